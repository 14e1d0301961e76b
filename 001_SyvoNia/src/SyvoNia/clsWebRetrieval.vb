' Downloads a URL on a background thread, while a watchdog thread aborts the download after 15
' minutes. A caller sets Host, WebPage and the option fields, then calls GetURL, which returns at
' once; it then polls Finished and reads ReturnValue and ElapsedTime. WebRetrieval_Real does the
' work: it pulls credentials out of the host, fetches the bytes and can save them to a file. It
' returns either the raw bytes or text decoded by the page's meta charset, with tags stripped on
' request; failures come back as strings starting with 'ERROR'.
Namespace SyvoNia
Public Class clsWebRetrieval
    ''' <summary>
    ''' The worker thread is created along with the instance, and a .NET thread can be started only
    ''' once, so each instance supports a single GetURL call.
    ''' </summary>
    Dim WRThread As New Threading.Thread(AddressOf GetURLProc)
    Public Host As String
    Public WebPage As String
    Public Strip_Tags As Boolean
    Public ByteArray As Boolean = False
    Public FileName As String = ""
    Public Port As Integer = 80
    ''' <summary>
    ''' The worker sets this to True once ReturnValue is ready; the watchdog and callers both poll
    ''' it.
    ''' </summary>
    Friend Finished As Boolean = False
    Public ReturnValue As Object = Nothing
    Public ElapsedTime As String

    Public Sub GetURL()
        WRThread.Name = "clsWebRetrieval Process"
        WRThread.Start()
        WatchDog()
    End Sub
    Private WDThread As Threading.Thread
    Private Sub WatchDog()
        WDThread = New Threading.Thread(AddressOf WatchDog_Proc)
        WDThread.Name = "clsWebRetrieval WatchDog"
        WDThread.Start()
    End Sub
    Private Sub WatchDog_Proc()
        Dim sw As New Stopwatch
        sw.Start()
        ' Checks every 10 ms until the worker reports Finished or 15 minutes have passed.
        Do
            Global_Utils.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Finished = False And sw.Elapsed.TotalMinutes <= 15
        sw.Stop()
        If Finished = False Then
            'did not finish
            ElapsedTime = "Aborted"
            ' A worker that is still running is aborted. If the worker has already ended without
            ' setting Finished, the flag is set here instead.
            If WRThread.IsAlive Then
                WRThread.Abort()
            Else
                Finished = True
            End If
        End If
    End Sub
    Private Sub GetURLProc()
        Dim sw As New Stopwatch
        sw.Start()
        ReturnValue = WebRetrieval_Real()
        sw.Stop()
        ' Only the Minutes component is used, and the 15-minute watchdog keeps runs under an hour;
        ' e.g. 75.3 s gives '1 Minutes, 15 Seconds, 300 Milliseconds'.
        ElapsedTime = sw.Elapsed.Minutes.ToString & " Minutes, " & sw.Elapsed.Seconds.ToString & " Seconds, " & sw.Elapsed.Milliseconds.ToString & " Milliseconds"
        Finished = True
    End Sub

    Public Function WebRetrieval_Real() As Object
        Dim wPage As String = ""
        Dim wUserName As String = ""
        Dim wPassword As String = ""

        Dim Temp As String = ""
        Dim useCreds As Boolean

        Dim wHost As String
        Dim FileContent() As Byte = New Byte(0) {}
        Dim pos As Integer
        Dim FName As String = ""

        FName = FileName
        wHost = Host

        If wHost.ToUpper.StartsWith("HTTP") = False And wHost.ToUpper.StartsWith("HTTPS") = False Then wHost = "HTTP://" & wHost 'error will occur if http:// is not specified

        'strip username/password
        pos = InStr(wHost, "//")
        Temp = Mid(wHost, pos + 2)
        pos = InStr(Temp, "@")
        If pos = 0 Then 'no user/pass
            useCreds = False
        Else
            useCreds = True
            Temp = Mid(Temp, 1, pos - 1)
            wUserName = MidString(Temp, 1, ":")
            wPassword = MidString(Temp, 2, ":")
        End If
        If Port <> 80 Then
            wHost = wHost & ":" & Port.ToString
        End If

        wPage = wHost & WebPage
        Try

            'create client and set credentials
            Dim webClient As New System.Net.WebClient

            If useCreds Then
                Dim myCache As New System.Net.NetworkCredential(wUserName, wPassword)
                webClient.Credentials = myCache
            Else
                webClient.Credentials = System.Net.CredentialCache.DefaultCredentials
            End If
            FileContent = webClient.DownloadData(wPage)
        Catch ex As Exception
            ' Download errors come back as a string even when ByteArray is set, so callers must
            ' check the type of the result.
            Return "ERROR: " & ex.Message
        End Try

        If FileContent Is Nothing Then
            If ByteArray Then
                Return Nothing
            Else
                Return ""
            End If
        End If


        Dim WriteFile As Boolean = False
        If Not String.IsNullOrEmpty(FName) Then
            WriteFile = True
            ' Names that don't start with '/' are placed under the executable folder.
            If Not FName.StartsWith("/") Then
                FName = Scheduler.Global_Vars2.gExePath & "/" & FName
            End If
        End If
        Try
            ' When saving without tag stripping, the raw bytes are written and returned, which
            ' skips both the ByteArray check and charset decoding.
            If WriteFile And Strip_Tags = False Then
                SaveToFileBinary(FName, FileContent)
                Return FileContent
            End If
        Catch ex As Exception
            Return "ERROR on Filewrite: " & ex.Message
        End Try

        If ByteArray Then Return FileContent
        Dim dta As String = ""
        'some sites hide content in META tags...try to find charset
        Try
            dta = System.Text.Encoding.ASCII.GetString(FileContent)
            Dim gt As Integer = 1
            Do
                ' Finds the first 'meta http-equiv=' and then 'charset=' after it. The loop ends
                ' with gt at that charset, or at 0 if either text is missing.
                gt = InStr(gt, dta.ToLower, "meta http-equiv=")
                If gt <> 0 Then
                    gt = InStr(gt + 15, dta.ToLower, "charset=")
                    If gt <> 0 Then Exit Do
                End If
            Loop While gt <> 0
            If gt <> 0 Then
                Dim pt As Integer = InStr(gt + 8, dta.ToLower, ">")
                If pt <> 0 Then
                    ' The charset text runs from after 'charset=' (8 characters) up to the next
                    ' '>', e.g. 'charset=utf-8">' yields 'utf-8"', which still passes the utf-8
                    ' test.
                    Dim cs As String = Mid(dta, gt + 8, pt - (gt + 8))
                    If cs.ToLower.Contains("utf8") Or cs.ToLower.Contains("utf-8") Then
                        'retreive again as utf encoding
                        dta = System.Text.Encoding.UTF8.GetString(FileContent)
                        If WriteFile Then
                            ' With a file name, the file receives the decoded, unstripped text and
                            ' any existing file is overwritten; tag stripping applies only to the
                            ' returned value.
                            My.Computer.FileSystem.WriteAllText(FName, dta, False)
                            If Strip_Tags Then
                                Return StripTags(dta)
                            Else
                                Return dta
                            End If
                        Else
                            If Strip_Tags Then
                                Return StripTags(dta)
                            Else
                                Return dta
                            End If
                        End If

                    Else
                        'retrieve again as default encoding
                        dta = System.Text.Encoding.Default.GetString(FileContent)
                        If WriteFile Then
                            My.Computer.FileSystem.WriteAllText(FName, dta, False)
                            If Strip_Tags Then
                                Return StripTags(dta)
                            Else
                                Return dta
                            End If
                        Else
                            If Strip_Tags Then
                                Return StripTags(dta)
                            Else
                                Return dta
                            End If
                        End If
                    End If
                End If
            End If
        Catch
            'retrieve again as ASCII
            Try
                ' If decoding or writing in the charset branch throws, the text is rebuilt as
                ' ASCII and write errors are swallowed, so a string is still returned.
                dta = System.Text.Encoding.ASCII.GetString(FileContent)
            Catch

            End Try
            If WriteFile Then
                Try
                    My.Computer.FileSystem.WriteAllText(FName, dta, False)
                Catch

                End Try

                If Strip_Tags Then
                    Return StripTags(dta)
                Else
                    Return dta
                End If
            Else
                If Strip_Tags Then
                    Return StripTags(dta)
                Else
                    Return dta
                End If

            End If
        End Try
        'All else fails, use the default encoding
        Try
            ' Reached when no meta charset is found.
            dta = System.Text.Encoding.Default.GetString(FileContent)
        Catch

        End Try
        ' Same save-then-return as the charset branches, but a failed write here is ignored.
        If WriteFile Then
            Try
                My.Computer.FileSystem.WriteAllText(FName, dta, False)
            Catch

            End Try

            If Strip_Tags Then Return StripTags(dta)
            Return dta
        Else
            If Strip_Tags Then Return StripTags(dta)
            Return dta
        End If

    End Function

End Class
End Namespace
