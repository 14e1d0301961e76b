' Builds a request object for ASP-style pages from a StateObject's name/value pairs, and answers
' server-variable lookups. InitObjects must run after state is assigned. It creates Form,
' QueryString, Cookies and a placeholder Query, then loads every pair into both Form and
' QueryString, joining repeated names with commas. ServerVariables maps a few standard variable
' names onto the stored path, client address and name, the web server's header collection for this
' state, and the state's user name.
Namespace SyvoNia
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Class request
        Public Cookies As Cookies
        Private FormLocal As QueryString
        Property Form() As QueryString
            Get
                Return FormLocal
            End Get
            Set(ByVal Value As QueryString)
                FormLocal = Value
            End Set
        End Property
        Public QueryString As QueryString

        Public rem_ip As String
        Public rem_name As String
        Public asp_path As String
        Public state As Scheduler.StateObject

        'this is for global_asa.asp file
        Public Query As Object

        ''' <summary>
        ''' Placeholder for Query: any index reads as "", and writes and add are ignored.
        ''' </summary>
        Class dummy_Query
            Sub New()
            End Sub
            Default Property Item(ByVal Index As Integer) As String
                Get
                    Item = ""
                End Get
                Set(ByVal Value As String)
                End Set
            End Property
            Sub add(ByVal data As String)
            End Sub
        End Class

        Sub InitObjects()


            Dim pairIndex As Integer
            Dim old_val As String = ""

            Query = New dummy_Query()
            Form = New QueryString()
            QueryString = New QueryString()
            Cookies = New Cookies

            ' Errors in the lines below are skipped instead of raised. A missing name is detected
            ' through LastError.
            On Error Resume Next
            ' The state is handed to Cookies only when Cookies has none yet.
            If IsNothing(Cookies.state) Then Cookies.state = state

            For pairIndex = 0 To state.lPairs - 1

                'get any existing values
                Form.LastError = 0
                ' A nonzero LastError after this lookup, or an empty collection, means the name is
                ' new. Otherwise the old entry is replaced by the joined value, so pairs a=1 and
                ' a=2 give Form("a") = "1,2".
                old_val = CStr(Form.Item(state.tPair(pairIndex).Name))
                If Form.LastError <> 0 Or Form.count() = 0 Then
                    Form.Add((state.tPair(pairIndex).Value), state.tPair(pairIndex).Name)
                Else
                    Form.remove((state.tPair(pairIndex).Name))
                    Form.Add((old_val & "," & state.tPair(pairIndex).Value), state.tPair(pairIndex).Name)
                End If
            Next pairIndex

            ' Filled from the same pairs as Form, so Form and QueryString end up with identical
            ' contents.
            For pairIndex = 0 To state.lPairs - 1

                'get any existing values
                QueryString.LastError = 0
                old_val = CStr(QueryString.Item(state.tPair(pairIndex).Name))
                If QueryString.LastError <> 0 Or QueryString.count() = 0 Then
                    QueryString.Add((state.tPair(pairIndex).Value), state.tPair(pairIndex).Name)
                Else
                    QueryString.remove((state.tPair(pairIndex).Name))
                    QueryString.Add((old_val & "," & state.tPair(pairIndex).Value), state.tPair(pairIndex).Name)
                End If
            Next pairIndex

        End Sub
        Sub InitServerVariables()
        End Sub

        ''' <summary>
        ''' Returns "" for any name not listed below. The header collection is fetched on every
        ''' call, even for names that do not use it.
        ''' </summary>
        Function ServerVariables(Optional ByRef var As String = "") As String

            Dim H As Collection
            Dim temps As String = ""
            Dim ret As String = ""

            H = Global_Vars.gWebServer.GetHeaders(state)

            Dim user As String

            user = ""
            ServerVariables = user

            ' Trimmed and upper-cased, so lookups ignore case and surrounding spaces.
            Select Case var.Trim.ToUpper
                Case "PATH_INFO"  'the http requested file
                    ServerVariables = asp_path
                Case "REMOTE_ADDR"  ' gets the client ip address
                    ServerVariables = rem_ip
                Case "REMOTE_HOST"  'gets the client name
                    ServerVariables = rem_name
                Case "HTTP_SERVER_SOFTWARE"
                    ServerVariables = "HomeSeer"
                ' Joins every header entry with commas and no spaces, e.g. "Host: a,Accept: b".
                Case "ALL_RAW"
                    Dim y As String
                    Dim z As String = ""
                    For Each y In H
                        If z = "" Then
                            z = z & y
                        Else
                            z = z & "," & y
                        End If
                    Next y

                    ServerVariables = z
                Case "HTTP_SERVER_PROTOCOL"
                    ServerVariables = "HTTP/1.0"
                Case "HTTP_USER_AGENT" 'gets the version of the web browser client
                    Dim a As String
                    ' Takes the first header containing AGENT anywhere, in any case, and returns
                    ' its text after the first colon.
                    For Each a In H
                        If InStr(1, UCase(a), "AGENT") Then

                            Call GetNameVal(System.Convert.ToString(a), temps, ret)
                            ServerVariables = ret
                            Exit For
                        End If
                    Next a
                Case "AUTH_USER"
                    user = state.UserName

                    If user = "" Then
                        ServerVariables = ""
                    Else
                        ServerVariables = user
                    End If

                    ' An empty user name is returned as "Username not set" rather than "".
                    If ServerVariables = "" Then ServerVariables = "Username not set"
                Case Else
                    ServerVariables = ""
            End Select
        End Function
        ''' <summary>
        ''' Splits a header at its first colon: "User-Agent: X" gives Name "User-Agent" and
        ''' val_Renamed "X", with the value trimmed.
        ''' </summary>
        Private Sub GetNameVal(ByRef H As String, ByRef Name As String, ByRef val_Renamed As String)
            Dim LastPos As Integer
            Dim temps As String = ""
            LastPos = InStr(1, H, ":")

            temps = H.Substring(LastPos).Trim
            val_Renamed = temps

            LastPos = InStr(1, H, ":")

            Name = H.Substring(0, LastPos - 1)
            Exit Sub
        End Sub
    End Class
End Namespace
