Imports Scheduler
Imports System.Reflection
Imports System.Threading
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports Microsoft.CSharp
Imports System.CodeDom.Compiler
Imports CSScriptLibrary
Imports HomeSeerAPI
Imports System.Net.Http

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
    Class clsRunScriptCSharp
    Public Shared gScriptNetEnginesLock As New Object
    ''' <summary>
    ''' Shared by every instance of this class. gScriptNetEnginesLock is the object declared for
    ''' locking it.
    ''' </summary>
    Public Shared gScriptNetEngines As Global_Vars2.ScriptNetItems()
    Public _name As String
    ''' <summary>
    ''' Passed to the script as the only element of its argument array.
    ''' </summary>
    Public _parm1 As Object = ""
    ''' <summary>
    ''' Name of the script method to call; when it is blank, Main is called instead.
    ''' </summary>
    Public _func As String = ""
    Public _state As Scheduler.StateObject = Nothing
    Public _phone_line As Short = 0
    Public _result As Object = ""
    Public _host As String
    ''' <summary>
    ''' Event reference copied onto both host objects before each run, and used to look up the
    ''' event.
    ''' </summary>
    Public _evref As Integer
    ''' <summary>
    ''' Untyped, so every call on the compiled Script instance is late-bound and only checked at run
    ''' time.
    ''' </summary>
    Private _script
    Private scr As String
    ''' <summary>
    ''' Becomes True only after Init has loaded, wrapped and compiled the script without error.
    ''' </summary>
    Public compiled As Boolean = False
    Public fpath As String
    Public file_date As Date
    Public nspace As String
    ''' <summary>
    ''' Set after the first successful run, so later Init calls return at once and the compiled
    ''' script is reused.
    ''' </summary>
    Public cached_host As Boolean = False
    Public running As Boolean
    Public abort_now As Boolean
    ''' <summary>
    ''' MREV_Run starts signalled, so the first pass of ExecuteScript runs at once. MREV_Done is set
    ''' after each completed pass and is never reset in this class.
    ''' </summary>
    Public MREV_Run As New ManualResetEvent(True)
    Public MREV_Done As New ManualResetEvent(False)

    ''' <summary>
    ''' Runs an inline C# statement or expression held in _name, skipping the first two characters.
    ''' The text is wrapped in a generated Script class, compiled with CSScript.Evaluator, given
    ''' host objects through InitHS, and then run. Any exception is logged and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function RunHSScript() As Object
        Try


#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
            Dim coding As New StringBuilder
            ' The character at index 1 picks the mode. "f" compiles the text as an expression and
            ' returns its value; anything else runs it as a statement and returns Nothing.
            If _name.Substring(1, 1) = "f" Then
                'function 
                coding.Append("using System;" & vbCrLf)
                coding.Append("using Scheduler;" & vbCrLf)
                coding.Append("using HomeSeerAPI;" & vbCrLf)
                coding.Append("public class Script {" & vbCrLf)
                coding.Append("  hsapplication hs;" & vbCrLf)
                coding.Append("  HomeSeer.PluginSdk.IHsController hs4;" & vbCrLf)
                coding.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _hs4) {" & vbCrLf)
                coding.Append("    hs = _hs;" & vbCrLf)
                coding.Append("    hs4 = _hs4;" & vbCrLf)
                coding.Append(" }" & vbCrLf)
                coding.Append(" public object run() {" & vbCrLf)
                ' No semicolon is added, so the expression text must end with its own. For
                ' example, text "1+2;" becomes "return 1+2;".
                coding.Append("     return " & _name.Substring(2) & vbCrLf)
                coding.Append(" }" & vbCrLf)
                coding.Append("}" & vbCrLf)
                ' Compiles the generated source and returns an instance of its Script class, or
                ' Nothing.
                _script = CSScript.Evaluator.LoadCode(coding.ToString)
                If _script IsNot Nothing Then
                    Me._result = _script.InitHS(hsiface, hsiface)
                    _result = _script.run
                End If
                Return _result
            Else

                coding.Append("using System;" & vbCrLf)
                coding.Append("using Scheduler;" & vbCrLf)
                coding.Append("using HomeSeerAPI;" & vbCrLf)

                coding.Append("public class Script {" & vbCrLf)
                coding.Append("  hsapplication hs;" & vbCrLf)
                coding.Append("  HomeSeer.PluginSdk.IHsController hs4;" & vbCrLf)
                coding.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _hs4) {" & vbCrLf)
                coding.Append("    hs = _hs;" & vbCrLf)
                coding.Append("    hs4 = _hs4;" & vbCrLf)
                coding.Append(" }" & vbCrLf)
                coding.Append(" public void run() {" & vbCrLf)
                coding.Append("   " & _name.Substring(2) & vbCrLf)
                coding.Append(" }" & vbCrLf)
                coding.Append("}" & vbCrLf)
                ' The host objects are created only if no earlier Init or run has made them;
                ' otherwise the existing ones are reused.
                If hs_legacy Is Nothing Then hs_legacy = New Scheduler.hsapplication
                If hs_hs4 Is Nothing Then hs_hs4 = New Scheduler.hsapplication
                _script = CSScript.Evaluator.LoadCode(coding.ToString)
                If _script IsNot Nothing Then
                    _script.InitHS(hs_legacy, hs_hs4)
                    _script.run()
                End If
                Return Nothing
            End If
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
        Catch ex As Exception
            ' Logs the failing statement first, then the exception message.
            WriteMon("SCRIPT", _name.Substring(2), "", 0, "HomeSeer", 0, True, 0, 0)
            WriteMon("Error", "Running C# script statement: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Function

    ''' <summary>
    ''' Loads the script file named in _name, splits off any call parameters, and wraps the file
    ''' body inside a generated Script class. It then compiles the class and sets compiled. Every
    ''' failure is logged and ends the method with compiled unchanged.
    ''' </summary>
    Public Sub Init()
        Dim coding As New Text.StringBuilder
        Dim err As String = ""
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail

#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
        Dim i As Integer
        _name = FixPath(_name)

        Try

            ' A script that has already run keeps its compiled instance, so it is not reloaded or
            ' recompiled.
            If Me.cached_host Then Exit Sub

            Dim path As String = ""
            ' A name starting with "/" is used as a full path; any other name is taken as relative
            ' to the scripts folder under gExePath.
            If _name.StartsWith("/") Then
                path = ""
            Else
                path = Scheduler.Global_Vars2.gExePath
                path &= "\scripts\"
            End If

            ExtractParms() 'the parameters must be extracted so the path in _name will work (delimited with a parenthesis, conflict with dir names in path)

            fpath = FixPath(path & _name)  'set full path to the script in case user used relative path from (HS\html), (.) 
            Try
                scr = ReadScript(fpath, path)
                ' The file's write time is recorded so the loaded copy can later be compared with
                ' the file on disk.
                Me.file_date = IO.File.GetLastWriteTime(fpath)
            Catch exz As Exception
                WriteMon("Error", "Initializing script run: " & exz.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End Try


            ' An empty result from ReadScript is reported as a missing file.
            If scr = "" Then
                err = "File not found: " & _name
                WriteMon("Error", "Loading script " & _name & " :" & err, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If

            scnum += 1
            ' Only lines before the first "{" are scanned. Lines holding a //css_ directive, in
            ' any case, are moved to the very top of the generated source and blanked in the
            ' script.
            Dim ar() As String = scr.Split(vbLf)
            For i = 0 To ar.Count - 1
                If ar(i).Contains("{") Then Exit For
                If ar(i).ToLower.Trim.Contains("//css_") Then
                    coding.Append(ar(i) & vbCrLf)
                    ar(i) = ""
                End If
            Next
            scr = Join(ar, vbCrLf)

            coding.Append(vbLf)

            ' Same scan, matched without regard to case: any line before the first "{" that
            ' contains "using" anywhere is moved ahead of the generated class.
            ar = scr.Split(vbLf)
            'get rid of existing using directives
            For i = 0 To ar.Count - 1
                If ar(i).Contains("{") Then Exit For
                If ar(i).ToLower.Contains("using") Then
                    coding.Append(ar(i) & vbCrLf)
                    ar(i) = ""
                End If
            Next
            scr = Join(ar, vbCrLf)

            coding.Append(vbLf)

            ' Standard imports added to every script, placed after the script's own directives and
            ' using lines.
            coding.Append("using System;" & vbCrLf)
            coding.Append("using System.Linq;" & vbCrLf)
            coding.Append("using Scheduler;" & vbCrLf)
            coding.Append("using SyvoNia;" & vbCrLf)
            coding.Append("using HomeSeerAPI;" & vbCrLf)
            coding.Append("using HomeSeer.PluginSdk;" & vbCrLf)
            coding.Append("using Newtonsoft.Json;" & vbCrLf)

            'read additional references from the settings.ini file
            Dim sReferences = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "ScriptingReferences", "")
            ' The setting is a comma-separated list of "namespace;assembly" pairs. For example,
            ' "MyLib;C:\libs\MyLib.dll" references that DLL and adds "using MyLib;". An entry
            ' without ";" throws on sRefs(1); the error is logged as a warning and that entry is
            ' skipped.
            Dim sScriptingReferences As String() = Split(sReferences, ",")
            Dim oneNameSpace As String = ""
            For i = 0 To UBound(sScriptingReferences)
                Try
                    If Not sScriptingReferences(i) = "" Then
                        If sScriptingReferences(i).ToLower.Contains("newtonsoft") Or sScriptingReferences(i).ToLower.Contains("pluginsdk") Then
                            'these two are now included in the standard imports
                            Continue For 'do not want the user to override with their own versions because the interface will fail!
                        End If
                        Dim sRefs() As String = Split(sScriptingReferences(i), ";")
                        ' Set before ReferenceAssembly so that the warning below can name the
                        ' entry that failed.
                        oneNameSpace = sRefs(0)
                        CSScript.Evaluator.ReferenceAssembly(sRefs(1))
                        coding.Append("using " & sRefs(0) & ";" & vbCrLf)
                    End If
                Catch ex As Exception
                    WriteMon("Warning", "C# scripting, could not add assembly referenced from settings.ini (item is case sensitive): " & oneNameSpace, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
            Next

            ' The script body is placed inside this class, so the file must declare members such
            ' as Main and no class of its own. hs and hs4 are set by InitHS before each call.
            coding.Append("public class Script {" & vbCrLf)
            coding.Append("  hsapplication hs;" & vbCrLf)
            coding.Append("  HomeSeer.PluginSdk.IHsController hs4;" & vbCrLf)
            coding.Append("  public void InitHS(hsapplication _hs,HomeSeer.PluginSdk.IHsController _hs4) {" & vbCrLf)
            coding.Append("    hs = _hs;" & vbCrLf)
            coding.Append("    hs4 = _hs4;" & vbCrLf)
            coding.Append(" }" & vbCrLf)
            coding.Append(scr)
            coding.Append("}")
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
            Try
                ' On a compile error, the message and any inner message are logged and compiled
                ' stays False.
                _script = CSScript.Evaluator.LoadCode(coding.ToString)
                If _script Is Nothing Then Exit Sub
                Dim init_parms(1) As Object
                ' New host objects replace any earlier ones. ExecuteScript hands them to the
                ' script through InitHS.
                hs_legacy = CType(New Scheduler.hsapplication, IHSApplication)
                init_parms(0) = hs_legacy
                hs_hs4 = CType(New Scheduler.hsapplication, HomeSeer.PluginSdk.IHsController)
                init_parms(1) = hs_hs4
            Catch ex As Exception
                WriteMon("Error", "Compiling script (3)" & _name & ": " & ex.Message & "->Check your scripting references in settings.ini, they are case sensitive.", "", 0, "HomeSeer", 0, True, 0, 0)
                If ex.InnerException IsNot Nothing AndAlso Not ex.InnerException.Message = "" Then WriteMon("Error", "Compiling script (3)" & _name & ": " & ex.InnerException.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End Try
            Me.compiled = True
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
        Catch ex As Exception
            WriteMon("Error", "Initializing script engine: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try


    End Sub

    ''' <summary>
    ''' Splits a name such as test.cs("Main","abc") into _name = test.cs, _func = Main and _parm1 =
    ''' abc. When the name has no "(", nothing changes.
    ''' </summary>
    Private Sub ExtractParms()
        'extract possible parameters from name like a function call doFunc("func","parm1")
        Dim par_start As Integer
        Dim tmp As String = ""
        Dim s_start As Integer
        ' Finds the last "/" before the first quote, so slashes inside quoted parameters are not
        ' taken as path separators. If there is no "/", or it is at index 0, the search for "("
        ' starts at 0.
        s_start = If(_name.IndexOf("""") < 0, _name, _name.Substring(0, _name.IndexOf(""""))).LastIndexOf("/")
        If s_start > 0 Then

        Else
            s_start = 0
        End If
        par_start = _name.IndexOf("(", s_start)
        If par_start < 0 Then Exit Sub
        ' Mid is 1-based: tmp starts at the "(" itself, and _name keeps the par_start characters
        ' before it. For test.cs("Main","abc"), par_start is 7, so _name becomes test.cs.
        tmp = Mid(_name, par_start + 1)
        _name = Mid(_name, 1, par_start)
        ' Every parenthesis is removed, including any inside the quoted values.
        tmp = tmp.Replace("(", "")
        tmp = tmp.Replace(")", "")
        Dim p1_start As Integer = tmp.IndexOf("""")
        ' Parentheses without a quoted value leave _func and _parm1 as they were.
        If p1_start < 0 Then Exit Sub
        Dim p1_end As Integer = tmp.IndexOf("""", p1_start + 1)
        ' The first quoted string is the entry point.
        _func = tmp.Substring(p1_start + 1, p1_end - p1_start - 1)
        p1_start = tmp.IndexOf("""", p1_end + 1)
        p1_end = tmp.IndexOf("""", p1_start + 1)
        ' The second quoted string becomes the single parameter.
        _parm1 = tmp.Substring(p1_start + 1, p1_end - p1_start - 1)
    End Sub

    ''' <summary>
    ''' Worker loop for one script. Each time MREV_Run is signalled, it runs the compiled script
    ''' once in a free slot of gScrActive, then clears the slot and per-thread state and sets
    ''' MREV_Done. It returns when abort_now is found set after a wake, or on a thread abort.
    ''' </summary>
    Public Sub ExecuteScript()
        Dim doing As String = ""
        Dim parms(0) As Object
        Dim last_event As New Date
        Dim i As Integer
        ' On any other exception, the outer loop restarts and waits for the next MREV_Run signal.
        ' MREV_Done is not set for that pass.
        While (1)
            Try
                While (1)
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                    ' Reset right after the wait, so each Set gives exactly one pass, even if Set
                    ' was called again while the script ran.
                    MREV_Run.WaitOne()
                    MREV_Run.Reset() 'make sure no reentrancy
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail

                    ' abort_now is only checked after a wake, so stopping the thread needs
                    ' MREV_Run to be set as well.
                    If abort_now Then Exit Sub
                    Me.running = True 'For my_eval access for determining if object is in use
                    ' Parses _name again on each run, so a name that still has a parenthesised
                    ' part refreshes _func and _parm1.
                    ExtractParms()
                    If Not hs_legacy Is Nothing Then hs_legacy.evref = _evref
                    If Not hs_hs4 Is Nothing Then hs_hs4.evref = _evref
                    Dim ev As Scheduler.Classes.EventClass
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                    Try
                        If _evref <> 0 Then ev = Scheduler.Global_Vars2.EventManager.GetEvent(_evref)
                    Catch ex As Exception
                    End Try
                    Dim found As Boolean = False
                    ' Slots 0 to 40 give at most 41 scripts at once. Under the lock, the first
                    ' empty slot is claimed by storing _name in it, and i keeps that index until
                    ' the slot is cleared at end_script.
                    SyncLock Global_Vars2.gScrActiveLock
                        For i = 0 To 40
                            If Global_Vars2.gScrActive(i) = "" Then
                                found = True
                                Exit For
                            End If
                        Next
                        ' With no free slot, the active names are logged and the GoTo leaves the
                        ' SyncLock, which releases it. The jump lands past end_script, so no slot
                        ' is cleared.
                        If Not found Then
                            WriteMon("Error", "Too many scripts running, cannot run script: " & _name, "", 0, "HomeSeer", 0, True, 0, 0)
                            WriteMon("Warning", "The following scripts are running: ", "", 0, "HomeSeer", 0, True, 0, 0)
                            For i = 0 To 40
                                WriteMon("Script", Global_Vars2.gScrActive(i), "", 0, "HomeSeer", 0, True, 0, 0)
                            Next
                            running = False
                            GoTo script_done
                        End If
                        Global_Vars2.gScrActive(i) = _name
                    End SyncLock
                    If _script Is Nothing Then
                    Else
                        parms(0) = Me._parm1
                        ' A blank _func calls Main with the parameter array. Otherwise the named
                        ' method is called by reflection with the same array. InitHS runs first in
                        ' both cases.
                        If _func.Trim = "" Then
                            Try
                                Me._result = _script.InitHS(hs_legacy, hs_hs4)
                                Me._result = _script.Main(parms)
                            Catch ex As Exception
                                WriteMon("Error 1", "Running script " & _name & " :" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                If Not ex.InnerException Is Nothing Then WriteMon("Error 1", "Running script more info: " & ex.InnerException.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                GoTo end_script
                            End Try
                        Else
                            Try
                                Me._result = _script.InitHS(hs_legacy, hs_hs4)
                                ' A missing entry point shows up here as an exception, whose
                                ' message asks whether the method exists.
                                Me._result = CallByNameLocal(_script, _script.GetType, _func, CallType.Method, parms)
                            Catch ex4 As Exception
                                WriteMon("Error 3", "Running script " & _name & " :" & ex4.Message & "->Does entry point " & _func & " exist in script?" & ex4.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)
                                GoTo end_script
                            End Try
                        End If
                        ' Set only after a run without an exception. From then on, Init returns
                        ' early for this instance.
                        cached_host = True 'do not execute as regular thread anymore
                    End If
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
end_script:
                    ' Frees the slot claimed above, on both success and script error.
                    Global_Vars2.gScrActive(i) = ""
script_done:
                    running = False
                    Dim threadid As Integer
                    threadid = Thread.CurrentThread.ManagedThreadId
                    Try
                        ' Clears any no-log entry stored for this thread, keyed as "K" followed by
                        ' the managed thread ID.
                        If Global_Vars2.gcolNoLog.ContainsKey("K" & threadid.ToString) Then Global_Vars2.gcolNoLog.Remove("K" & threadid.ToString)
                    Catch ex As Exception
                    End Try
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                    Dim rh As RemoteHost = Nothing
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                    Try
                        ' If the remote host for _host had custom voice commands active, the flag
                        ' is cleared and its commands are rebuilt before listening resumes.
                        rh = GetRemoteHost(Me._host)
                    Catch ex2 As Exception
                        rh = Nothing
                    End Try
                    If Not rh Is Nothing Then
                        If rh.valid Then
                            If rh.vr.gCustomCommandsActive Then
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                                rh.vr.gCustomCommandsActive = False
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                                rh.vr.CreateVoiceCommands()
                                rh.client.StartListen()
                            End If
                            rh = Nothing
                        End If
                    End If
                    ' Signals whoever is waiting that this pass has finished.
                    MREV_Done.Set()
                End While
            Catch ex As Threading.ThreadAbortException
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                running = False
                WriteMon("Script", "Thread " & _name & " was aborted and has exited", "", 0, "HomeSeer", 0, True, 0, 0)
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                ' A thread abort ends the method; it is not restarted like other exceptions.
                Exit While
            Catch exm As Exception
                running = False 'possibly a script running out of semaphores
#Disable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                WriteMon("Warning", "C# script exception(" & Erl().ToString & "), re-starting: " & exm.Message, "", 0, "HomeSeer", 0, True, 0, 0)
#Enable Warning BC42016 ' Conversion from object to integer can cause the code to fail
                ' Restarts the outer loop. MREV_Run was already reset, so the thread waits for the
                ' next signal.
                Continue While
            End Try
        End While
    End Sub

End Class

End Namespace
