Imports HomeSeerAPI
Imports SyvoNia

Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer

    ''' <summary>
    ''' One received line, filled by ClientConnection.ProcessReceivedMessage and handed to the
    ''' command handlers. A line is TYPE|id|cmd|parms; parms keeps any further "|" fields.
    ''' </summary>
    Public Class Command_Data
        Public sender As ClientConnection
        Public data As String
        Public RawData() As Byte
        Public ldata As String
        Public cmd_type As String
        Public id As String
        Public cmd As String
        Public parms As String
        Public dataArray() As String
        Public parts() As String
        Public sRet As String
        Public dv As Scheduler.Classes.DeviceClass
    End Class

    ''' <summary>
    ''' Client actions; ClientAction sends the member's name to the clients as text.
    ''' </summary>
    Public Enum Actions
        Start_Listening = 1
        Screen_Close = 2
        Screen_Show_Only = 3
        Screen_Show_Also = 4
        Control_Set_URL_Norm = 5
        Control_Activate = 6
        Control_DeActivate = 7
    End Enum

    ''' <summary>
    ''' Handles one queued host event (parms(0) is the event type). A device value or string
    ''' change is pushed to the logged-in clients as DEVICECHANGE|ref, value, status, image
    ''' (Chr(3) between the fields, Chr(2) at the end); a set that leaves the record as it was
    ''' sends nothing. Added, changed or deleted devices and events go out as
    ''' CONFIGCHANGE|target, id, ref, action to clients and designers, so they reload their lists.
    ''' </summary>
    Private Sub HSEventReal(ByVal parms() As Object)
        If parms Is Nothing OrElse parms.Length = 0 Then Exit Sub
        If ClientTable.Count = 0 Then Exit Sub
        Try
            Select Case CInt(parms(0))
                Case Enums.HSEvent.VALUE_CHANGE, Enums.HSEvent.STRING_CHANGE
                    ' element 4 is the device ref, as SendEventCallBack reads it
                    Dim dvref As Integer = CInt(parms(4))
                    Dim sRec As String = dvref.ToString & Chr(3) & hsiface.DeviceValueEx(dvref).ToString & Chr(3)
                    Dim statusP As CAPI.CAPIStatus = Nothing
                    Try
                        statusP = hsiface.CAPIGetStatus(dvref)
                    Catch
                    End Try
                    If statusP IsNot Nothing Then
                        sRec &= System.Web.HttpUtility.HtmlDecode(statusP.Status) & Chr(3) & statusP.ImageFile
                    Else
                        sRec &= Chr(3)
                    End If
                    SyncLock DeviceChangeCheck.SyncRoot
                        If CStr(DeviceChangeCheck(dvref)) = sRec Then Exit Sub
                        DeviceChangeCheck(dvref) = sRec
                    End SyncLock
                    LastDeviceChangeData = "DEVICECHANGE|" & sRec & Chr(2)
                    WriteDebug("Device change pushed: " & sRec)
                    SendToClients(LastDeviceChangeData)
                Case Enums.HSEvent.CONFIG_CHANGE
                    ' 1 target (device or event), 2 id, 3 device or event ref, 4 how it changed
                    Dim sMsg As String = "CONFIGCHANGE|" & CStr(parms(1)) & Chr(3) & CStr(parms(2)) & Chr(3) & CStr(parms(3)) & Chr(3) & CStr(parms(4)) & Chr(2)
                    SendToClients(sMsg)
                    SendToDesignerClients(sMsg)
            End Select
        Catch ex As Exception
            WriteDebug("Error handling event: " & ex.Message)
        End Try
    End Sub

    Public Function GetDeviceByRefLocal(ByVal ref As Integer) As Scheduler.Classes.DeviceClass
        Try
            Return CType(hsiface.GetDeviceByRef(ref), Scheduler.Classes.DeviceClass)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches a URL (camera snapshot, file) and returns its bytes, Nothing when it fails.
    ''' Credentials may be given in the URL as http://user:pass@host/...
    ''' </summary>
    Public Class MyWebDownloadFile
        Public Function DownloadData(ByVal url As String) As Byte()
            Try
                Dim target As New Uri(If(InStr(UCase(url), "://") = 0, "http://" & url, url))
                Using wc As New System.Net.WebClient
                    If target.UserInfo <> "" Then
                        Dim up() As String = Uri.UnescapeDataString(target.UserInfo).Split(":"c)
                        wc.Credentials = New System.Net.NetworkCredential(up(0), If(up.Length > 1, up(1), ""))
                        target = New UriBuilder(target) With {.UserName = "", .Password = ""}.Uri
                    End If
                    Return wc.DownloadData(target)
                End Using
            Catch ex As Exception
                WriteDebug("Download failed for " & url & ": " & ex.Message)
                Return Nothing
            End Try
        End Function
    End Class

End Class
End Namespace
