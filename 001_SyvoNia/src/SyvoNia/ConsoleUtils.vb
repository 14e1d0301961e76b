Imports System.Diagnostics
Imports System.IO
Namespace SyvoNia
Friend Class ConsoleUtils

    ''' <summary>
    ''' Sends an emulated ctrl + c keypress to the supplied process
    ''' </summary>
    ''' <param name="p">The process to send the keypress to</param>
    ''' <param name="ffmpegToolPath">The path to FFMPEG tool</param>
    ''' <returns>Whether the process was sucessfully sent and exited with SuccessCode</returns>
    Friend Shared Function SendConsoleCtrlC(p As Process, ffmpegToolPath As String) As Boolean
        Dim ProcessId As UInteger = CUInt(p.Id)
        ' UseShellExecute must be False for CreateNoWindow to apply. The helper executable has to
        ' sit in ffmpegToolPath.
        Using ptiProcess As Process = Process.Start(New ProcessStartInfo(Path.Combine(ffmpegToolPath, "NReco.VideoConverter.SendCtrlC.exe"), ProcessId.ToString()) With {
            .WindowStyle = ProcessWindowStyle.Hidden,
            .CreateNoWindow = True,
            .UseShellExecute = False,
            .WorkingDirectory = ffmpegToolPath
        })
        ' There is no timeout, so this blocks until the helper exits.
        ptiProcess.WaitForExit()
        ' True only means the helper exited with 0; p itself is not checked here.
        Return (ptiProcess.ExitCode = 0)
        End Using
    End Function
End Class
End Namespace
