' Gives ASP-style pages a response object whose members forward output, redirects, content type
' and page termination to the global web server. Every call passes along state, which picks the
' connection, so state must be assigned before any member is used.
Imports Scheduler

Namespace SyvoNia
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Class response
        Public Cookies As Cookies 'Collection
        Public state As StateObject

        Sub New()
            Cookies = New Cookies
        End Sub

        Sub BinaryWrite(ByVal data As Object)
            Dim varByteArray() As Byte
            Try
                varByteArray = CType(data, Byte())
            Catch ex As Exception
                varByteArray = CType(data, System.Byte())
            End Try
            Try
                ' Sends the original data object, and any exception from the send is ignored.
                Global_Vars.gWebServer.tcp_start_send_binarywrite(state, data, False)
            Catch ex As Exception
            End Try
        End Sub

        Sub Write(ByRef data As Object)
            send(data)
        End Sub

        ''' <summary>
        ''' A QueryString argument is sent one item at a time, from index 1 to count, each as a
        ''' separate string. Any other value is sent once via Convert.ToString. Errors are skipped
        ''' because of On Error Resume Next.
        ''' </summary>
        Sub send(ByRef data As Object)
            On Error Resume Next
            Dim ahab As Short
            If TypeOf data Is QueryString Then
                Dim tData As QueryString
                tData = CType(data, QueryString)
                If tData.count > 0 Then
                    Dim db1 As Object

                    Dim num As Short
                    num = tData.count
                    For ahab = 1 To num
                        db1 = tData.Item(ahab)
                        Global_Vars.gWebServer.tcp_start_send_script(state, Convert.ToString(db1), False)

                    Next ahab
                End If
                tData = Nothing

            Else

                Global_Vars.gWebServer.tcp_start_send_script(state, Convert.ToString(data), False)
            End If
        End Sub

        Sub redirect(ByRef page As String)
            Global_Vars.gWebServer.SetRedirect(page, state)
        End Sub

        Sub end_page()
            Global_Vars.gWebServer.TerminateASP(state)
        End Sub

        ''' <summary>
        ''' Same effect as end_page. The brackets are needed because End is a VB keyword.
        ''' </summary>
        Sub [end]()
            Global_Vars.gWebServer.TerminateASP(state)
        End Sub

        Property ContentType() As String
            Get
                ' Always reads as ""; the value set is forwarded to the web server and not stored
                ' here.
                ContentType = ""
            End Get
            Set(ByVal Value As String)
                Global_Vars.gWebServer.SetContentType(state, Value)
            End Set
        End Property

        Property Expires() As Integer
            Get

            End Get

            Set(ByVal Value As Integer)

            End Set
        End Property

    End Class
End Namespace
