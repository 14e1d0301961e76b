Imports System.Collections.Specialized
Imports System.Web

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault

#Region "Backup Page"
    ''' <summary>
    ''' backup.html: action=backup (location=local|cloud) starts a backup; action=restore_date
    ''' (date, cloud=1 for the cloud list) lists the backups of that day; action=restore and
    ''' action=restore_cloud (file) unpack a backup into RestoreConfig, applied at the next start;
    ''' action=status returns the progress of both.
    ''' </summary>
    Private Sub BackupPost(ByRef state As StateObject, querystring As String)
        ' A missing key reads as Nothing, so a post without an action matches no Case and adds
        ' nothing to the page.
        Dim parts As NameValueCollection = HttpUtility.ParseQueryString(querystring)
        Try
            Select Case parts("action")
                Case "backup"
                    ' Any location other than "cloud", including a missing one, passes True. A
                    ' non-empty returned message is shown as a popup instead of the Running
                    ' status.
                    Dim msg As String = BackupManager.BackupConfigStart(parts("location") <> "cloud")
                    If msg <> "" Then
                        pageCommands.Add("popmessage", msg)
                    Else
                        divToUpdate.Add("backup_status", "Running")
                    End If
                Case "restore_date"
                    Dim rdate As Date
                    ' An unparseable date only pops a message; restore_list keeps whatever it
                    ' showed before.
                    If Not Date.TryParse(parts("date"), rdate) Then
                        pageCommands.Add("popmessage", "Invalid date")
                        Exit Select
                    End If
                    Dim items As List(Of BackupManager.restore_item)
                    If parts("cloud") = "1" Then
                        BackupManager.available_cloud_restore_dates()
                        items = BackupManager.GetCloudRestoreList(rdate)
                    Else
                        items = BackupManager.GetRestoreList(rdate)
                    End If
                    Dim sb As New System.Text.StringBuilder
                    For Each ri In items
                        ' Each option's value is the bare file name, which a later restore post
                        ' sends back as "file". Its text is the time followed by the file. An
                        ' empty list clears restore_list.
                        sb.Append("<option value=""" & HttpUtility.HtmlAttributeEncode(ri.restore_file) & """>" & HttpUtility.HtmlEncode(ri.restore_time & " " & ri.restore_file) & "</option>")
                    Next
                    divToUpdate.Add("restore_list", sb.ToString)
                Case "restore", "restore_cloud"
                    Dim rfile As String = parts("file")
                    ' Names containing ".." are refused along with empty ones, so such a name
                    ' never reaches RestorePrep or RestorePrepCloud.
                    If StringIsNullOrEmpty(rfile) OrElse rfile.Contains("..") Then
                        pageCommands.Add("popmessage", "No backup file selected")
                        Exit Select
                    End If
                    If parts("action") = "restore" Then
                        BackupManager.RestorePrep(rfile)
                    Else
                        BackupManager.RestorePrepCloud(rfile)
                    End If
                    ' Only the starting text is set here; later status posts replace it with
                    ' progress.
                    divToUpdate.Add("restore_status", "Preparing restore of " & HttpUtility.HtmlEncode(rfile))
                Case "status"
                    ' Backup progress is always reported. The restore text is chosen in order:
                    ' error first, then 100 as ready, then any value above 0. For example, 40
                    ' gives "Preparing restore (40%)", while 0 with no error leaves restore_status
                    ' untouched.
                    divToUpdate.Add("backup_status", HttpUtility.HtmlEncode(BackupManager.backup_status) & " (" & BackupManager.backup_progress.ToString & "%)")
                    If BackupManager.restore_error <> "" Then
                        divToUpdate.Add("restore_status", HttpUtility.HtmlEncode(BackupManager.restore_error))
                    ElseIf BackupManager.restore_prep_progress = 100 Then
                        divToUpdate.Add("restore_status", "Restore is ready, it is applied when the system restarts")
                    ElseIf BackupManager.restore_prep_progress > 0 Then
                        divToUpdate.Add("restore_status", "Preparing restore (" & BackupManager.restore_prep_progress.ToString & "%)")
                    End If
            End Select
        Catch ex As Exception
            ' Page commands added before the exception stay in place; the failure is only written
            ' to the monitor.
            WriteMon("Error", "Backup page: " & ex.Message)
        End Try
    End Sub
#End Region

End Class
End Namespace
