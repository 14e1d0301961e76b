' Holds the settings for one script run as public fields. RunScriptProc takes a single Object so
' it matches a thread-pool or timer callback signature, but it ignores stateInfo and the fields.
' It calls RunHSScript, which only logs an error that .txt scripts cannot run on Linux.
Imports HomeSeerAPI
Imports Scheduler
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Limilabs.Client
Imports Limilabs.Client.SMTP
Imports System.Net.Mime.MediaTypeNames

Namespace SyvoNia
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Class clsRunScript

        Public _name As String
        Public _parm1 As Object = ""
        Public _func As String = ""
        Public _state As StateObject = Nothing
        Public _phone_line As Short = 0
        Public _allow_ui As Boolean = False
        Public _result As Object = ""
        Public _dtmf As String
        Public _timeout As Integer
        Public _host As String
        Public _evref As Integer
        Public _Threaded As Boolean = True

        Public Sub RunScriptProc(ByVal stateInfo As Object)

            RunHSScript()

        End Sub
        Sub RunHSScript()
            'should not be here, handled by scriptManager.ProcessScript
            WriteMon("Error", "Cannot run .txt script on Linux, only .vb scripts are supported")

        End Sub
    End Class
End Namespace
