Imports System.IO
Imports System.Web
Imports Scheduler

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault

    ''' <summary>linuxtools.html posts the fields of the LinuxTools page, which handles them.</summary>
    Private Sub LinuxToolsPost(ByRef state As StateObject, ByVal data As String)
        ' The result of postBackProc goes straight to AddReply; no checks are made here.
        AddReply(Web_UI_LinuxToolsPage.postBackProc(state, data))
    End Sub

    ''' <summary>
    ''' system.html?action=shutdown_hs|shutdown_system|restart_system posts confirm=Yes; the
    ''' LinuxTools page does the shutdown or restart.
    ''' </summary>
    Private Sub SystemPost(ByRef state As StateObject, ByVal data As String)
        Dim parts = HttpUtility.ParseQueryString(data)
        ' Nothing happens unless confirm is "Yes".
        If parts("confirm") <> "Yes" Then Exit Sub
        Select Case parts("action")
            Case "shutdown_hs"
                ' Each action is turned into the single confirm field that the LinuxTools page
                ' expects. Any other action is ignored.
                AddReply(Web_UI_LinuxToolsPage.postBackProc(state, "ConfirmShutdownhs=Yes"))
            Case "shutdown_system"
                AddReply(Web_UI_LinuxToolsPage.postBackProc(state, "ConfirmShutdowncontroller=Yes"))
            Case "restart_system"
                AddReply(Web_UI_LinuxToolsPage.postBackProc(state, "ConfirmRestart=Yes"))
        End Select
    End Sub

    ''' <summary>newpass.html: the system password of the controller (oldpass, newpass, new2pass), changed by the LinuxTools page.</summary>
    Private Sub NewPassPost(ByRef state As StateObject, ByVal data As String)
        Dim parts = HttpUtility.ParseQueryString(data)
        If parts("pass_submit") <> "Submit" Then Exit Sub
        ' The fields are re-encoded with UrlEncode, so an "&" or "=" inside a password does not
        ' split the rebuilt query string.
        AddReply(Web_UI_LinuxToolsPage.postBackProc(state, "pass_submit=Submit&oldpass=" & HttpUtility.UrlEncode(parts("oldpass")) &
                 "&newpass=" & HttpUtility.UrlEncode(parts("newpass")) & "&new2pass=" & HttpUtility.UrlEncode(parts("new2pass"))))
    End Sub

    ''' <summary>editscript.html?file=name: saves the posted scripttext over the file in the scripts folder.</summary>
    Private Sub EditScriptPost(ByRef state As StateObject, ByVal data As String)
        Dim parts = HttpUtility.ParseQueryString(data)
        If parts("action") <> "savescript" Then Exit Sub
        ' A missing file parameter becomes "", and the blank-name check below then rejects it.
        Dim sFile As String = If(parts("file"), "")
        Dim sPath As String = FixPath(gExePath & "\scripts\" & sFile)
        ' Rejects blank names, names ending in ".vben" in any case, and paths that
        ' IsPathInsideFolder does not accept as lying in the scripts folder.
        If sFile.Trim = "" OrElse sFile.ToLower.EndsWith(".vben") OrElse Not IsPathInsideFolder(FixPath(gExePath & "\scripts"), sPath) Then
            pageCommands.Add("popwarningmessage", "Invalid script file name.")
            Exit Sub
        End If
        Try
            ' WriteAllText creates the file or replaces its contents. A missing scripttext writes
            ' an empty file.
            File.WriteAllText(sPath, If(parts("scripttext"), ""))
            pageCommands.Add("popsuccessmessage", "Script " & sFile & " saved.")
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Error saving script " & sFile & ": " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
