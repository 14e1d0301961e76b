' Handles a group of client commands for the server: forwarding data from one client to another
' named client, listing connected clients, logging users in with plain or AES-encrypted
' credentials, switching debug output, reporting the web server addresses, fetching RSS content
' and serving files from the application folder. Each handler receives a Command_Data holding the
' sending connection, the request id, the raw parms string and the split dataArray. Handlers reply
' through sender.SendData as the request id, a pipe and a payload, ended by Chr(2). Walks over
' ClientTable are done under SyncLock on its SyncRoot. A successful login marks the sender as
' authenticated and stores its user name.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Management
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.VELBEVAN.ClientConnection
Imports Newtonsoft.Json.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SyvoNia


Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer


#Region "Other Command Functions"
    ''' <summary>
    ''' Forwards a request to the live client whose name is in dataArray(4), then tells the sender
    ''' "ok" or "error", each followed by the id. Any exception also answers "error".
    ''' </summary>
    Protected Sub OtherCommand_SendFile(ByVal Command_Args As Command_Data)
        Try
            Dim tClient As ClientConnection
            Dim tDE As DictionaryEntry
            Dim tFound As Boolean

            WriteDebug("Got SendFile request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))

            SyncLock ClientTable.SyncRoot
                For Each tDE In ClientTable
                    tClient = DirectCast(tDE.Value, ClientConnection)
                    ' Only clients that are still connected and not flagged ReadyToRemove can be
                    ' targets.
                    If (tClient.ReadyToRemove = False) And (tClient.Connected = True) And (tClient.Name = Command_Args.dataArray(4)) Then
                        tFound = True
                        ' Blanking the first two fields makes Join start with "||", which
                        ' Substring(2) then drops. For example, {"a","b","c","d","tgt","x"}
                        ' becomes "||c|d|tgt|x", and "c|d|tgt|x" is sent.
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        Dim tData As String = Join(Command_Args.dataArray, "|")
                        WriteDebug("Sending data to client...")
                        If tClient.SendData(tData.Substring(2) & Chr(2)) = False Then
                            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
                        Else
                            WriteDebug("Sending ok to client.")
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                        End If
                        ' Stops at the first match, so when two clients share a name only the
                        ' first one in the table's enumeration order receives the data.
                        Exit For
                    End If
                Next
            End SyncLock
            ' tFound keeps its default False when no client matched, so the sender gets "error"
            ' after the lock is released.
            If tFound = False Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            End If
            WriteDebug("Done sending data to client")
        Catch ex As Exception
            WriteDebug("ERROR: Exception in OtherCommand_SendFile  : " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Builds a list of live clients. Each record holds name, IP, type, version and platform
    ''' separated by Chr(3), and records are separated by vbCr. With no live clients the reply is
    ''' just the id and a pipe. An exception sends no reply.
    ''' </summary>
    Protected Sub OtherCommand_Clients(ByVal Command_Args As Command_Data)
        Try
            Dim X As ClientConnection
            Dim DE As DictionaryEntry
            Dim tRet As String = ""
            SyncLock ClientTable.SyncRoot
                For Each DE In ClientTable
                    X = CType(DE.Value, ClientConnection)
                    ' Logs every table entry, including those that are then skipped.
                    WriteDebug("FOUND" & X.Name & ":" & X.RemoteIPAddress.ToString)
                    If (X.ReadyToRemove = False) And (X.Connected = True) Then
                        WriteDebug(X.Name & ":" & X.RemoteIPAddress.ToString & " is connected, adding to the list")
                        If tRet = "" Then
                            tRet = X.Name & Chr(3) & X.RemoteIPAddress.ToString & Chr(3) & X.Client_Type & Chr(3) & X.Client_Version & Chr(3) & X.Client_Platform
                        Else
                            tRet = tRet & vbCr & X.Name & Chr(3) & X.RemoteIPAddress.ToString & Chr(3) & X.Client_Type & Chr(3) & X.Client_Version & Chr(3) & X.Client_Platform
                        End If
                    Else
                        WriteDebug(X.Name & ":" & X.RemoteIPAddress.ToString & " is NOT connected, not adding to the list")
                    End If
                Next
            End SyncLock

            Command_Args.sender.SendData(Command_Args.id & "|" & tRet & Chr(2))
        Catch ex As Exception
            WriteMon("HSTouch Server ERROR", "Exception in Clients line  : " & ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Expects parms as "user::pass". Split cuts at every "::", so only the text between the first
    ''' and second separator is used as the password; for "bob::a::b" the password is "a".
    ''' </summary>
    Protected Sub OtherCommand_Authenticate(ByVal Command_Args As Command_Data)
        WriteDebug("Got data from " & Command_Args.sender.Name & " : (AUTHENTICATION MESSAGE)")
        If Command_Args.parms.Contains("::") = False Then
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
        Else
            Dim params() As String = Split(Command_Args.parms, "::")
            Dim tUser As String = params(0).Trim

            Dim tValid As Boolean = False
            Try
                ' Any exception from validation counts as a failed login.
                tValid = hsiface.WEBValidateUser(tUser, params(1).Trim)
            Catch ex As Exception
                tValid = False
            End Try

            If tValid = False Then
                Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
            Else
                ' -1 stands for a right that could not be read. It is refused together with the
                ' Reserved and ChangeConfig levels, and all three get "INVALID LEVEL".
                Dim rl As Util.UserRight = -1
                Try
                    rl = Util.GetUserRight(tUser)
                Catch ex As Exception
                    rl = -1
                End Try
                If (rl = -1) Or (rl = Util.UserRight.Reserved) Or (rl = Util.UserRight.ChangeConfig) Then
                    Command_Args.sender.SendData(Command_Args.id & "|INVALID LEVEL" & Chr(2))
                Else
                    Command_Args.sender.user = tUser
                    Command_Args.sender.IsAuthenticated = True
                    Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                    ' iPhone and Android clients return here. Any other platform triggers a
                    ' TIMECHANGE broadcast carrying the server's current time through
                    ' SendToClients.
                    If (Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone) Or (Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android) Then
                        Exit Sub
                    End If
                    HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & Chr(2))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow as OtherCommand_Authenticate, except both halves of "user::pass" arrive as Base64
    ''' AES ciphertext. Each half is decrypted with its own AES instance built from the same key
    ''' string.
    ''' </summary>
    Protected Sub OtherCommand_AuthenticateENC(ByVal Command_Args As Command_Data)
        Dim tAes As SyvoNia.AES
        Dim passOK As Boolean = False

        If Command_Args.parms.Contains("::") = False Then
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
        Else
            Dim params() As String = Split(Command_Args.parms, "::")
            Dim tOK As Boolean = False
            Dim tUser As String = ""
            Try
                tAes = New SyvoNia.AES("YOUR_ENCRYPTION_KEY")
                tUser = tAes.DecryptFromBase64(params(0))
                tAes = New SyvoNia.AES("YOUR_ENCRYPTION_KEY")
                Dim tPass As String = tAes.DecryptFromBase64(params(1))
                tAes = Nothing
                WriteDebug("Logging in user " & tUser)
                tOK = hsiface.WEBValidateUser(tUser, tPass)
            Catch ex As Exception
                ' A decryption failure and a validation failure both fall through to the "Bad
                ' user/pass" reply.
                Console.WriteLine("Error with decryption: " & ex.Message & ex.StackTrace)
                tOK = False
            End Try

            If tOK = False Then
                ' tUser is still empty here if decrypting the user name failed.
                WriteMon("Error", "Client login refused, bad username/pass, username requested was: " & tUser)
                Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
            Else
                Dim rl As Util.UserRight = -1
                Try
                    rl = Util.GetUserRight(tUser)
                Catch ex As Exception
                    rl = -1
                End Try
                If (rl = -1) Or (rl = Util.UserRight.Reserved) Or (rl = Util.UserRight.ChangeConfig) Then
                    Command_Args.sender.SendData(Command_Args.id & "|INVALID LEVEL" & Chr(2))
                Else
                    Command_Args.sender.IsAuthenticated = True
                    Command_Args.sender.user = tUser
                    Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                    If (Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone) Or (Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android) Then
                        Exit Sub
                    End If
                    HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & Chr(2))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' CBool accepts "True"/"False" and numeric strings, where "0" gives False and other numbers
    ''' give True. Any other text throws, which is logged with no reply sent.
    ''' </summary>
    Protected Sub OtherCommand_DebugHost(ByVal Command_Args As Command_Data)
        Try
            gDebugHSTouch = CBool(Command_Args.parms)
            WriteDebug("Got DebugHost data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugHost line  : " & ex.Message)
            Exit Sub
        End Try
    End Sub
    Protected Sub OtherCommand_DebugComm(ByVal Command_Args As Command_Data)
        Try
            gDebugHSTouch = CBool(Command_Args.parms)
            WriteDebug("Got DebugComm data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
            Exit Sub
        End Try
    End Sub
    Protected Sub OtherCommand_GetHSWebSite(ByVal Command_Args As Command_Data)
        Try
            Dim ret As String = "http://" & Mid(hsiface.LANIP, 1, InStr(hsiface.LANIP, "(") - 1).Trim & ":" & hsiface.WebServerPort & Chr(6) & "http://" & Mid(hsiface.WANIP, 1, InStr(hsiface.WANIP, "(") - 1).Trim & ":" & hsiface.WebServerPort
            Command_Args.sender.SendData(Command_Args.id & "|" & ret & Chr(2))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads parms as Chr(3)-separated fields: URL, pattern and target device are required, while
    ''' country and zip code are optional. A missing required field throws and the reply carries
    ''' sRet instead of content.
    ''' </summary>
    Protected Sub OtherCommand_RSSData(ByVal Command_Args As Command_Data)
        Dim tRssUrl As String = ""
        Dim tRssPattern As String = ""
        Dim tRssTargetDevice As String = ""


        Dim tCountry As String = ""
        Dim tZipCode As String = ""

        Dim tContent As String = ""
        Try
            Try
                Command_Args.dataArray = Split(Command_Args.parms, Chr(3))
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try
            ' An index past the end of the array throws here and is handled by the outer Catch.
            tRssUrl = Command_Args.dataArray(0).Trim
            tRssPattern = Command_Args.dataArray(1).Trim
            tRssTargetDevice = Command_Args.dataArray(2).Trim
            Try
                tCountry = Command_Args.dataArray(3).Trim
            Catch ex As Exception
            End Try
            Try
                tZipCode = Command_Args.dataArray(4).Trim
            Catch ex As Exception
            End Try
            ' An empty URL answers with sRet without calling GetRSSData.
            If tRssUrl = "" Then
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                Exit Sub
            End If

            tContent = GetRSSData(tRssUrl, tRssPattern, tRssTargetDevice, tCountry, tZipCode)
            Command_Args.sender.SendData(Command_Args.id & "|" & tContent & Chr(2))

        Catch ex As Exception
            WriteMon("HSTouch Server", "Error in RSSData: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try

    End Sub
    Protected Sub OtherCommand_GetFile(ByVal Command_Args As Command_Data)
        Dim filePath As String
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        filePath = ""
        Try
            filePath = Command_Args.dataArray(0).Trim
            Dim tAppPath As String = hsiface.GetAppPath()
            filePath = tAppPath & "/" & filePath.Replace("file://", "")
            WriteDebug("Requesting normal file: " & filePath)
            If IsPathInsideFolder(tAppPath & "/", filePath) = False Then
                WriteMon("Error", "File requested by client is outside the application folder: " & filePath)
                Command_Args.sRet = "NOTHING"
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                Exit Sub
            End If
        Catch ex As Exception
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
            Exit Sub
        End Try
        Try
            ' The whole file is read into memory and sent as one Base64 message. A missing or
            ' unreadable file answers "NOTHING".
            Dim plain_bytes As Byte() = IO.File.ReadAllBytes(filePath)
            Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(plain_bytes) & Chr(2))
        Catch ex As Exception
            WriteMon("Error", "File requested by client was not found: " & filePath)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try
    End Sub
    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments are resolved before comparing. The base
    ''' gets a trailing separator so that "C:\App" does not accept "C:\AppOther\x". The prefix test
    ''' ignores case.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal basePath As String, ByVal candidate As String) As Boolean
        Dim tBase As String = IO.Path.GetFullPath(basePath)
        If Not tBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) AndAlso Not tBase.EndsWith(IO.Path.AltDirectorySeparatorChar.ToString()) Then
            tBase &= IO.Path.DirectorySeparatorChar
        End If
        Return IO.Path.GetFullPath(candidate).StartsWith(tBase, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

End Class
End Namespace
