' Compiles a VB.NET script file into an in-memory assembly, then runs its entry points on request
' from a worker thread. Init reads the script and moves its Imports lines above a generated
' namespace. It wraps the rest of the body in a VBWrapper class that has hs and hs4 fields,
' compiles it, creates one wrapper instance and hands it the two shared application objects
' through InitHS. ExecuteScript waits on MREV_Run and, on each signal, reserves a slot in the
' shared gScrActive table. It then calls Main or the named function with _parm1, stores the return
' value in _result and sets MREV_Done. ExecuteScript relies on oType and oExecInstance, which only
' a successful Init assigns.
Imports System.Threading
Imports System.CodeDom.Compiler
Imports System.IO
Imports Scheduler
Imports System.Reflection

Namespace SyvoNia
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Class clsRunVBNetScript
        ''' <summary>
        ''' Script path as given by the caller, optionally followed by a ("func","arg") suffix that
        ''' ExtractParms splits off.
        ''' </summary>
        Public _name As String
        ''' <summary>
        ''' Passed as the only argument to the invoked entry point on every run.
        ''' </summary>
        Public _parm1 As Object = ""
        ''' <summary>
        ''' Empty or blank means Main is invoked; otherwise the public method of this name is looked
        ''' up on VBWrapper.
        ''' </summary>
        Public _func As String = ""
        Public _state As StateObject = Nothing
        Public _phone_line As Short = 0
        ''' <summary>
        ''' Return value of the last successful invocation; if Invoke throws, it keeps the value
        ''' from the run before.
        ''' </summary>
        Public _result As Object = ""
        Public _host As String
        ''' <summary>
        ''' Copied into evref of both shared application objects at the start of each run.
        ''' </summary>
        Public _evref As Integer

        Private scr As String
        Public compiled As Boolean = False
        Public fpath As String
        Public file_date As DateTime
        Public nspace As String
        ''' <summary>
        ''' When True, Init does nothing. ExecuteScript sets it after a run that did not jump to
        ''' next_continue.
        ''' </summary>
        Public cached_host As Boolean = False
        Public running As Boolean
        Public abort_now As Boolean
        ''' <summary>
        ''' Starts signalled, so the worker thread's first WaitOne returns at once and runs one pass
        ''' without an outside Set.
        ''' </summary>
        Public MREV_Run As New System.Threading.ManualResetEvent(True)
        ''' <summary>
        ''' Starts unsignalled and is Set at the end of every pass, including passes skipped for
        ''' lack of a free slot; this class never resets it.
        ''' </summary>
        Public MREV_Done As New System.Threading.ManualResetEvent(False)

        Private oCodeProvider As Microsoft.VisualBasic.VBCodeProvider
        Private oMethodInfo As Reflection.MethodInfo
        Private oCResults As CompilerResults
        Private oType As Type
        ''' <summary>
        ''' Single wrapper instance, so any fields the script declares keep their values from one
        ''' run to the next.
        ''' </summary>
        Private oExecInstance As Object = Nothing

        Sub Init()
            Dim prms As CompilerParameters = New CompilerParameters
            '
            Dim sc As New System.Text.StringBuilder
            Dim ret As String = ""
            Dim assly As Assembly
            Dim scr_path As String = ""
            Dim i As Integer

            Dim result As Object = Nothing

            ' Normalised before the leading "/" test below, so that test sees the fixed
            ' separators.
            _name = FixPath(_name)

            Try

                If cached_host = False Then
                    ' A leading "/" is taken as an absolute path; any other name is looked up
                    ' under the scripts folder, e.g. "lights.vb" becomes gExePath &
                    ' "\scripts\lights.vb".
                    If _name.StartsWith("/") Then
                        scr_path = ""
                    Else
                        scr_path = gExePath
                        scr_path &= "\scripts\"
                    End If

                    ' Must run before fpath is built so the ("func","arg") suffix is not treated
                    ' as part of the file name.
                    ExtractParms()
                    fpath = FixPath(scr_path & _name)
                    Try
                        scr = ReadScript(fpath, scr_path)

                        file_date = System.IO.File.GetLastWriteTime(fpath)
                    Catch ex As Exception
                        WriteMon("Error", "Initializing script run: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        Exit Sub
                    End Try

                    ' Empty script text is reported as a missing file, and Init returns with
                    ' compiled still False.
                    If scr = "" Then
                        ret = "File not found: " & _name
                        WriteMon("Error", "Loading script " & _name & " :" & ret, "", 0, "HomeSeer", 0, True, 0, 0)
                        Exit Sub
                    End If

                    oCodeProvider = New VBRoslynCodeProvider

                    ' Increments the shared counter so each compile gets its own namespace, e.g.
                    ' scriptcode3. This keeps every VBWrapper's full type name distinct.
                    scnum += 1
                    nspace = "scriptcode" & Convert.ToString(scnum)

                    prms.ReferencedAssemblies.Add("System.dll")
                    prms.ReferencedAssemblies.Add("System.Core.dll")
                    prms.ReferencedAssemblies.Add("System.Xml.dll")
                    prms.ReferencedAssemblies.Add("System.Data.dll")
                    prms.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
                    prms.ReferencedAssemblies.Add("System.Data.DataSetExtensions.dll")
                    prms.ReferencedAssemblies.Add("System.Data.Linq.dll")
                    prms.ReferencedAssemblies.Add("System.Xml.Linq.dll")

                    ' These two bundled libraries are always referenced here. That is why the
                    ' settings loop below skips entries naming them.
                    prms.ReferencedAssemblies.Add(FixPath(gExePath & "/bin/homeseer/newtonsoft_13_0_3_27908/Newtonsoft.Json.dll"))
                    prms.ReferencedAssemblies.Add(FixPath(gExePath & "/bin/homeseer/pluginsdk_1_5_0_0/PluginSdk.dll"))

                    prms.ReferencedAssemblies.Add(FixPath(gExePath & "/HSCF.dll"))
                    prms.ReferencedAssemblies.Add(FixPath(gExePath & "/HomeSeerAPI.dll"))
                    prms.ReferencedAssemblies.Add(FixPath(gExePath & "/Scheduler.dll"))
                    prms.ReferencedAssemblies.Add(FixPath(gExePath & "/SyvoNia.dll"))

                    ' The setting is a comma-separated list of "name;path" items, and only the
                    ' part after the first ";" is used. "X;lib\x.dll" becomes gExePath\lib\x.dll,
                    ' "X;x.dll" stays a bare name, and "X;C:\x.dll" or "X;/opt/x.dll" is kept as
                    ' given. An item with no ";" throws on RRef(1) and is logged as a warning and
                    ' skipped.
                    Dim szRefs As String = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "ScriptingReferences", "")
                    Dim Refs() As String = Split(szRefs, ",")
                    Dim RRef() As String
                    Dim RefAssembley As String = ""
                    For i = 0 To UBound(Refs)
                        Try
                            If Refs(i) <> "" Then
                                If Refs(i).ToLower.Contains("newtonsoft") Or
                                    Refs(i).ToLower.Contains("pluginsdk") Then
                                    Continue For
                                End If

                                RRef = Split(Refs(i), ";")
                                RefAssembley = RRef(1)
                                If RefAssembley.StartsWith("/") Or RefAssembley.Contains(":") Then
                                    'if the assembly path has a slash at the beginning or if has a colon, 
                                    'then assume the path is fully qualified, so don't add the gexepath to it
                                Else
                                    If RefAssembley.Contains("\") Or RefAssembley.Contains("/") Then RefAssembley = gExePath & "\" & RefAssembley
                                End If
                                RefAssembley = FixPath(RefAssembley)
                                prms.ReferencedAssemblies.Add(RefAssembley)
                            End If
                        Catch ex As Exception
                            WriteMon("Warning", "VB Net scripting, could not add assembly referenced from settings.ini (item is case sensitive): " & RefAssembley, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try
                    Next i
                    ' A library target generated in memory, so CompiledAssembly can be used
                    ' directly without an output file.
                    prms.CompilerOptions = "/t:library"
                    prms.GenerateInMemory = True

                    'Add default imports to all scripts
                    sc.Append("Imports System" & vbCrLf)
                    sc.Append("Imports System.Xml" & vbCrLf)
                    sc.Append("Imports System.Data" & vbCrLf)
                    sc.Append("Imports System.Linq" & vbCrLf)
                    sc.Append("Imports System.Data.Linq" & vbCrLf)
                    sc.Append("Imports Microsoft.VisualBasic" & vbCrLf)
                    sc.Append("Imports Scheduler" & vbCrLf)
                    sc.Append("Imports SyvoNia" & vbCrLf)
                    sc.Append("Imports HomeSeerAPI" & vbCrLf)
                    sc.Append("Imports HomeSeerAPI.CAPI" & vbCrLf)
                    sc.Append("Imports System.Collections" & vbCrLf)
                    sc.Append("Imports HomeSeer.PluginSdk" & vbCrLf)

                    'Add Script specified Imports statements
                    Dim sLines() As String = scr.Split(vbLf)
                    For i = 0 To sLines.Count - 1
                        ' Trimmed and lower-cased, so indented lines and any capitalisation of
                        ' Imports also match.
                        If sLines(i).Trim.ToLower.StartsWith("imports ") Then
                            sc.Append(sLines(i) & vbCrLf)
                            sLines(i) = ""
                        End If
                    Next
                    scr = Join(sLines, vbLf)

                    ' The remaining script text becomes the body of VBWrapper, so it must consist
                    ' of member declarations such as Sub Main(parm As Object), which can use the
                    ' hs and hs4 fields.
                    sc.Append(vbCrLf & "Namespace " & nspace & vbCrLf)
                    sc.Append("Class VBWrapper " & vbCrLf)
                    sc.Append("dim hs as object" & vbCrLf)
                    sc.Append("dim hs4 as HomeSeer.PluginSdk.IHsController" & vbCrLf)
                    sc.Append("public sub InitHS(_hs as object,_hs4 as object)" & vbCrLf)
                    sc.append("hs = _hs" & vbCrLf)
                    sc.append("hs4 = _hs4" & vbCrLf)
                    sc.Append("end sub" & vbCrLf)
                    sc.Append(scr)
                    sc.Append("End Class " & vbCrLf)
                    sc.Append("End Namespace" & vbCrLf)

                    ' Run the compiler and pass back the results
                    Try
                        oCResults = oCodeProvider.CompileAssemblyFromSource(prms, New String() {sc.ToString()})

                        ' Each reported entry is logged, and Init returns with compiled False and
                        ' no instance created.
                        If oCResults.Errors.Count <> 0 Then
                            For i = 0 To oCResults.Errors.Count - 1
                                WriteMon("Error", "Compiling script (1)" & _name & ": " & oCResults.Errors.Item(i).ErrorText, "", 0, "HomeSeer", 0, True, 0, 0)
                            Next
                            Exit Sub
                        End If

                        ' Two elements (upper bound 1), matching InitHS(_hs, _hs4).
                        Dim parms(1) As Object
                        assly = oCResults.CompiledAssembly
                        oExecInstance = assly.CreateInstance(nspace & ".VBWrapper")
                        oType = oExecInstance.GetType
                        oMethodInfo = oType.GetMethod("InitHS")
                        ' The shared application objects are created on first use and then reused
                        ' by every script this class compiles.
                        If hs_legacy Is Nothing Then hs_legacy = New hsapplication
                        parms(0) = hs_legacy
                        If hs_hs4 Is Nothing Then hs_hs4 = New hsapplication
                        parms(1) = hs_hs4
                        result = oMethodInfo.Invoke(oExecInstance, parms)

                    Catch ex As Exception
                        WriteMon("Error", "Compiling script (2)" & _name & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        Exit Sub
                    End Try

                    ' Reached only after the compile and the InitHS call both succeed.
                    compiled = True
                End If
            Catch ex As Exception
                WriteMon("Error", "Initializing script engine: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub
        ''' <summary>
        ''' Parses a name like file.vb("Func","arg"): _name becomes "file.vb", _func "Func" and
        ''' _parm1 "arg". Only a "(" after the last "/" before the first double quote counts. With no "(", _func and _parm1 keep
        ''' their current values. All parentheses are stripped, and at least four double quotes are
        ''' required; otherwise Substring gets a negative length and throws.
        ''' </summary>
        Private Sub ExtractParms()
            Dim parms As String = ""
            Dim index, index2, indexStart As Integer
            Dim quotePos As Integer = _name.IndexOf("""")
            If quotePos >= 0 Then
                indexStart = _name.Substring(0, quotePos).LastIndexOf("/")
            Else
                indexStart = _name.LastIndexOf("/")
            End If
            If indexStart > 0 Then
                'do nothing
            Else
                indexStart = 0
            End If

            index = _name.IndexOf("(", indexStart)
            If index < 0 Then
                'no parms
                Exit Sub
            End If
            ' Mid is 1-based. For a.vb("F","x") the "(" is at index 4, so _name becomes "a.vb" and
            ' parms starts at the "(".
            parms = Mid(_name, index + 1)
            _name = Mid(_name, 1, index)

            parms = parms.Replace("(", "")
            parms = parms.Replace(")", "")

            ' After the parentheses are stripped, parms is "F","x" with quotes at 0, 2, 4 and 6.
            ' That gives _func = Substring(1, 1) = F and _parm1 = Substring(5, 1) = x.
            index = parms.IndexOf("""")
            index2 = parms.IndexOf("""", index + 1)
            _func = parms.Substring(index + 1, index2 - index - 1)

            index = parms.IndexOf("""", index2 + 1)
            index2 = parms.IndexOf("""", index + 1)
            _parm1 = parms.Substring(index + 1, index2 - index - 1)

        End Sub

        ''' <summary>
        ''' Meant to run as a thread's body. The outer loop restarts after an unexpected exception.
        ''' The method returns on abort_now, when compile errors were recorded, or on
        ''' ThreadAbortException.
        ''' </summary>
        Sub ExecuteScript()
            Dim parms(0) As Object
            Dim sw As Stopwatch          'for logging runtime of scripts
            Dim sw2 As Stopwatch          'for logging runtime of scripts

            While True
                Try
                    While 1
                        ' Waiting and then resetting means each Set of MREV_Run produces exactly
                        ' one pass.
                        MREV_Run.WaitOne()
                        MREV_Run.Reset()
                        ' Checked only after waking, so setting abort_now takes effect at the next
                        ' Set of MREV_Run.
                        If abort_now Then Exit Sub

                        running = True

                        ' Re-parses _name on every run, so a caller can change the target by
                        ' setting _name before signalling. With no "(" in it, _func and _parm1
                        ' keep their earlier values.
                        ExtractParms()
                        If hs_legacy IsNot Nothing Then hs_legacy.evref = _evref
                        If hs_hs4 IsNot Nothing Then hs_hs4.evref = _evref

                        ' Used below as the key "K<thread id>" to remove this thread's entry from
                        ' gcolNoLog after each run.
                        Dim runas_current_thread As Integer = Threading.Thread.CurrentThread.ManagedThreadId
                        Dim tempRemHostObject As HomeSeerAPI.RemoteHost

                        'If this is not initialization, and a host already is chosen
                        'attempt to run a script
                        Try
                            ' Any exception raised by this check is ignored by the empty Catch.
                            If oCResults.Errors.Count > 0 Then
                                running = False
                                Exit Sub
                            End If
                        Catch : End Try

                        Dim found_one As Boolean = False
                        ' This local shadows the counter Init uses; here it is the index of the
                        ' gScrActive slot claimed for this run.
                        Dim scnum As Integer
                        ' Slots 0 to 40 (41 in all) are shared by every script under
                        ' gScrActiveLock, and the first empty one is claimed with this script's
                        ' name. When none is free, the running names are logged and the pass jumps
                        ' to skip_clear, which leaves the table untouched because no slot was
                        ' taken.
                        SyncLock gScrActiveLock
                            For scnum = 0 To 40
                                If gScrActive(scnum) = "" Then
                                    found_one = True
                                    Exit For
                                End If
                            Next
                            If found_one = False Then
                                WriteMon("Error", "Too many scripts running, cannot run script: " & _name, "", 0, "HomeSeer", 0, True, 0, 0)
                                WriteMon("Warning", "The following scripts are running: ", "", 0, "HomeSeer", 0, True, 0, 0)
                                Dim x As Integer
                                Dim rscripts As String = "Running scripts: "
                                For x = 0 To 40
                                    rscripts &= "->" & gScrActive(x)
                                Next x
                                WriteMon("Scripts", rscripts, "", 0, "HomeSeer", 0, True, 0, 0)
                                running = False
                                GoTo skip_clear
                            Else
                                gScrActive(scnum) = _name
                            End If
                        End SyncLock

                        ' Exactly one argument is passed, so Main or the named function must take
                        ' one parameter.
                        parms(0) = _parm1

                        If _func.Trim = "" Then
                            ' Serialises invocation with any other code that locks this same
                            ' instance.
                            SyncLock Me
                                Try
                                    ' Bit value 2 of gDebug turns on event logging and timing of
                                    ' the call.
                                    If (gDebug And 2) Then
                                        fDEBUG_EVENTS("Calling Main in vb.net script " & _name)
                                        sw = New Stopwatch
                                        sw.Start()
                                    End If

                                    Try
                                        ' GetMethod returns Nothing when Main is absent. The
                                        ' Invoke that follows then throws, and the inner Catch
                                        ' logs it as Error 0.
                                        oMethodInfo = oType.GetMethod("Main")
                                        _result = oMethodInfo.Invoke(oExecInstance, parms)
                                    Catch ex As Exception
                                        WriteMon("Error 0", "Running script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                    End Try

                                    If (gDebug And 2) Then
                                        sw.Stop()
                                        fDEBUG_EVENTS("Done Calling Main in vb.net script " & _name & " Runtime: " & sw.ElapsedMilliseconds.ToString() & " milliseconds")
                                    End If
                                Catch ex As Exception
                                    WriteMon("Error 1", "Running script " & _name & " :" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                    GoTo next_continue
                                End Try
                            End SyncLock
                        Else
                            SyncLock Me
                                Try
                                    If (gDebug And 2) Then
                                        fDEBUG_EVENTS("Calling " & _func & " in vb.net script " & _name)
                                        sw2 = New Stopwatch
                                        sw2.Start()
                                    End If

                                    Try
                                        ' GetMethod matches public members by exact case, so _func
                                        ' must be spelled as in the script. A failed lookup or
                                        ' call is logged by the inner Catch as Error 00.
                                        oMethodInfo = oType.GetMethod(_func)
                                        _result = oMethodInfo.Invoke(oExecInstance, parms)
                                    Catch ex As Exception
                                        WriteMon("Error 00", "Running script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                    End Try

                                    If (gDebug And 2) Then
                                        sw2.Stop()
                                        fDEBUG_EVENTS("Done Calling " & _func & " in vb.net script " & _name & " Runtime: " & sw2.ElapsedMilliseconds.ToString() & " milliseconds")
                                    End If
                                Catch ex As Exception
                                    WriteMon("Error 3", "Running script " & _name & " :" & ex.Message & "->Does entry point " & Me._func & " exist in script?" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)
                                    GoTo next_continue
                                End Try
                            End SyncLock
                        End If

                        ' Skipped when either outer Catch jumps to next_continue.
                        cached_host = True

                        'script finished, clear out last running column
next_continue:
                        ' Both the normal path and the error path come here to free the claimed
                        ' slot.
                        gScrActive(scnum) = ""
skip_clear:
                        Try
                            If gcolNoLog.ContainsKey("K" & runas_current_thread.ToString) Then gcolNoLog.Remove("K" & runas_current_thread.ToString)
                        Catch exz As Exception
                        End Try

                        tempRemHostObject = Nothing
                        Try
                            ' After each run, if the remote host named by _host is valid and its
                            ' custom voice commands are active, the flag is cleared, the voice
                            ' commands are rebuilt and listening restarts.
                            tempRemHostObject = GetRemoteHost(_host)
                        Catch exx As Exception
                            tempRemHostObject = Nothing
                        End Try

                        If (tempRemHostObject IsNot Nothing) Then
                            If (tempRemHostObject.valid) AndAlso (tempRemHostObject.vr.gCustomCommandsActive) Then
                                tempRemHostObject.vr.gCustomCommandsActive = False
                                tempRemHostObject.vr.CreateVoiceCommands()
                                tempRemHostObject.client.StartListen()
                            End If
                            tempRemHostObject = Nothing
                        End If

                        running = False

                        ' Lets a waiting caller know this pass has finished; _result now holds its
                        ' return value.
                        MREV_Done.Set()
                    End While
                Catch exthread As ThreadAbortException
                    running = False
                    WriteMon("Script", "Thread " & _name & " was aborted and has exited", "", 0, "HomeSeer", 0, True, 0, 0)
                    Exit While
                Catch ex As Exception
                    running = False
                    WriteMon("Warning", "VB.Net script exception with script " & _name & ", re-starting: " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
            End While
        End Sub

    End Class

End Namespace
