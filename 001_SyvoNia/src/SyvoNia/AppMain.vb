' The program's start: what SC_Main expects of its host (install root as the working directory, Logs and
' Config, path and version, PreInit, Init, the shutdown request), then it waits for the shutdown.
Namespace SyvoNia

Module AppMain

    Private sc As SC_Main

    ''' <summary>
    ''' The install root is the first argument, else the folder of the program.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim root As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), AppDomain.CurrentDomain.BaseDirectory)).TrimEnd(IO.Path.DirectorySeparatorChar)
        IO.Directory.SetCurrentDirectory(root)
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "Logs"))
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "Config"))

        sc = New SC_Main
        sc.SetPath(root)
        sc.SetEXEVersion(GetAssemblyFileVersion())
        sc.SetLogToConsole(Not Console.IsInputRedirected)
        AddHandler sc.StartShutdown, Sub() sc.ShutDown(False, False)
        ' Ctrl+C (SIGINT) asks for the same clean shutdown
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               sc.ShutDown(False, False)
                                           End Sub
        sc.PreInit()
        sc.Init()
        ' the remote-app API (it listens on gHostIP, which the start sets)
        Do While sc.IsLoading() And Not sc.IsShutdown
            Threading.Thread.Sleep(250)
        Loop
        sc.StartClientRemoting()

        Do Until sc.IsShutdown
            Threading.Thread.Sleep(250)
        Loop
        Environment.Exit(0)
    End Sub

End Module

End Namespace
