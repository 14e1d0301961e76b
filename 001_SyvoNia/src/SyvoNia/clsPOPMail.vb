' Polls a mailbox on a background thread and keeps the messages seen so far in gmlist, keyed by
' "K" plus the server UID. The mailbox is either Gmail over IMAP with SSL or a configured POP3
' server. InitPOPClient starts CheckMailThread, and each pass opens a connection through
' OpenConnection, adds entries for UIDs not yet listed, closes the connection and passes each
' entry not yet handled to HandlePOP. The getters read cached fields from gmlist by position,
' while GetMessageText and MessageDelete reconnect and find the message by its stored UID. POPLock
' keeps these open, use and close sequences from interleaving on the shared imap and pop3 objects.
Imports System.Text

Imports Limilabs.Client.POP3
Imports Limilabs.Client.IMAP
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Scheduler

Namespace SyvoNia
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Friend Class clsPOPMail

    Public SendBusy As Boolean
    Public lockobj As New Object
    ''' <summary>
    ''' Held across the whole open, use and close sequence in MessageDelete, GetMessageText and each
    ''' polling pass.
    ''' </summary>
    Private POPLock As New Object

    Public PopThread As System.Threading.Thread

    ''' <summary>
    ''' Values are eMailEntry objects under keys of "K" plus the UID; an Integer passed to Item
    ''' selects by insertion position, which is how the index parameters of the getters are read.
    ''' </summary>
    Public gmlist As New Specialized.OrderedDictionary
    Private guindex As Integer
    Private Const NO_ERROR As Integer = 0
    Private Const GEN_ERROR As Integer = 1

    Private gConnected As Boolean
    Private gRcvError As Integer
    Private gCurrentMess As Integer
    Private gMessCount As Integer
    Private gLastMessCount As Integer
    Private gActualSize As Integer
    Public gMailOK As Boolean

    Private gsdata As String = ""

    Private imap As Imap
    Private pop3 As Pop3

    ''' <summary>
    ''' Logs instead of throwing: the inner Catch closes the connection and rethrows, and the outer
    ''' Catch reports it once the lock has been released.
    ''' </summary>
    Public Sub MessageDelete(ByRef index As Integer)
        Try
            SyncLock (POPLock)
                Try
                Dim ret As Boolean = OpenConnection()
                If ret Then

                    If gEmailUseGmail Then
                        ' SelectInbox opens the mailbox for writing, which deletion needs, whereas
                        ' the polling pass only uses ExamineInbox.
                        imap.SelectInbox()
                        ' The UID stored on the entry locates the message, so this does not depend
                        ' on server numbering. gmlist itself is not changed here.
                        imap.DeleteMessageByUID(CLng(gmlist.Item(index).UID))
                    Else
                        pop3.DeleteMessageByUID(gmlist.Item(index).UID)
                    End If

                Else
                    WriteMon("Warning", "Unable to delete requested message from server")
                End If
                CloseConnection()
                Catch
                    CloseConnection()
                    Throw
                End Try
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Deleting email: " & ex.Message)
        End Try
    End Sub

    Public Function GetmessageSubject(ByRef index As Integer) As String
        Dim Subj As String = ""
        Try
            ' A position outside the list throws inside the Try and gives an empty string;
            ' GetMessageDate follows the same pattern.
            Subj = gmlist.Item(index).mSubject
        Catch ex As Exception

        End Try
        Return Subj
    End Function

    ''' <summary>
    ''' Downloads the whole message again by UID instead of using the body cached in gmlist. The
    ''' bytes are decoded with the system default encoding before parsing, and an HTML message is
    ''' reduced to its text; a failed connection or any exception gives an empty string.
    ''' </summary>
    Public Function GetMessageText(ByRef index As Integer) As String
        Dim TextBody As String = ""

        Try
            SyncLock (POPLock)
                Try
                Dim ret As Boolean = OpenConnection()
                If ret Then
                    Dim sMsg As String
                    Dim mail As IMail

                    If gEmailUseGmail Then
                        imap.SelectInbox()
                        sMsg = System.Text.Encoding.Default.GetString(imap.GetMessageByUID(gmlist.Item(index).UID))
                        mail = New MailBuilder().CreateFromEml(sMsg)
                    Else
                        sMsg = System.Text.Encoding.Default.GetString(pop3.GetMessageByUID(gmlist.Item(index).UID))
                        mail = New MailBuilder().CreateFromEml(sMsg)
                    End If

                    If mail.IsHtml = True Then
                        TextBody = mail.GetTextFromHtml()
                    Else
                        TextBody = mail.TextDataString
                    End If

                    CloseConnection()
                Else
                    TextBody = ""
                End If
                Catch
                    CloseConnection()
                    Throw
                End Try
            End SyncLock

        Catch ex As Exception
            WriteMon("Error", "Getting email body: " & ex.Message)
        End Try

        Return TextBody

    End Function

    Public Function GetMessageTo(ByRef index As Integer) As String
        Dim sTo As String = ""

        Return sTo

    End Function

    Public Function GetMessageToDisplay(ByRef index As Integer) As String
        Dim sTo As String = ""

        Return sTo

    End Function

    Public Function GetMessageFrom(ByRef index As Integer) As String
        Try
            Dim sFrom As String = gmlist.Item(index).mFrom
            Dim retpos As Integer
            ' Takes the text between the first "<" and the next ">", so "Name <addr>" gives
            ' "addr". The appended ">" makes a missing closing bracket take the rest of the
            ' string, a value with no "<" comes back whole, and when mFrom joins several mailboxes
            ' only the first address is returned.
            retpos = InStr(1, sFrom, "<")
            If retpos <> 0 Then
                sFrom = Mid(sFrom, retpos + 1)
                sFrom = Left(sFrom, InStr(sFrom & ">", ">") - 1)
            End If

            Return sFrom
        Catch
        End Try
        Return ""
    End Function

    Public Function GetMessageFromDisplay(ByRef index As Integer) As String
        Dim sFrom As String = ""
        Dim retpos As Integer
        Try

            sFrom = gmlist.Item(index).mFrom
            ' Keeps everything before the first "<", trailing space included, so "Name <addr>"
            ' gives "Name "; with no "<" the whole mFrom is returned.
            retpos = InStr(1, sFrom, "<")
            If retpos <> 0 Then
                sFrom = Left(sFrom, retpos - 1)

            End If

        Catch
        End Try

        Return sFrom
    End Function

    Public Function GetMessageDate(ByRef index As Integer) As String
        Dim mdate As String = ""
        Try
            mdate = gmlist.Item(index).mdate
        Catch ex As Exception

        End Try
        Return mdate
    End Function

    Public Function GetMessageCount() As Integer
        Return gmlist.Count
    End Function

    Public Sub InitPOPClient()
        Try

            If Not PopThread Is Nothing Then
                ' A running poll thread is aborted and given up to five seconds to end before a
                ' new one starts; CheckMailThread rethrows the abort so that it ends.
                PopThread.Abort()
                PopThread.Join(5000)
            End If


            If gPOPCheckForMail Then
                WriteMon("Startup", "Initializing email, will check server for new email")
                Try
                    ' This instance only shows that the library can be created; OpenConnection
                    ' builds a fresh Pop3 for each connection.
                    pop3 = New Pop3
                Catch ex As Exception
                    WriteMon("Error", "Initializing email system: " & ex.Message)
                    Exit Sub
                End Try
                PopThread = New System.Threading.Thread(AddressOf CheckMailThread)
                PopThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_E-Mail Polling"
                PopThread.Start()
            End If
        Catch ex As Exception
            WriteMon("Error", "Initializing email: " & ex.Message)
        End Try
    End Sub

    Public Sub ShutdownPOPClient()
        ' Only clears the flag: the polling thread keeps running and skips straight to its wait on
        ' each pass, still ending when gInShutDown is seen.
        gPOPCheckForMail = False
    End Sub

    ''' <summary>
    ''' Runs forever and exits only when gInShutDown is seen at the top of a pass. The first pass
    ''' that connects only records existing messages. Later passes send each new message to HandlePOP once.
    ''' </summary>
    Public Sub CheckMailThread()
        Dim i, index As Integer
        Dim email As eMailEntry
        Dim tNow As Date
        Dim Connected As Boolean
        Dim first As Boolean = True
        Dim m As Limilabs.Mail.IMail = Nothing
        Dim imaplist As List(Of Int64) = Nothing
        Dim popList As List(Of String) = Nothing

        Dim UIDStr As String = ""

        Dim aevent As New System.Threading.AutoResetEvent(False)

        first = True

        If gEmailUseGmail Then
            WriteMon("email", "Start checking server for email using Gmail")
        Else
            WriteMon("email", "Start checking server for email using POP")
        End If


        fDEBUG_TRACE("Enter CheckMail")

        Do Until 1 = 2
            Try

                fDEBUG_EMAIL("Checking eMail...")

                If gInShutDown Then Exit Sub


                ' Polling switched off or catch-up in progress skips the server but still waits
                ' the normal interval.
                If gPOPCheckForMail = False Then GoTo wait
                If gCatchingUp Then GoTo wait

                gRcvError = 0

                gsdata = ""



                SyncLock (POPLock)
                    Try
                    Connected = OpenConnection()
                    ' On a failed connection the pass jumps to CleanUp, and Connected stays False
                    ' so the first-pass baseline below is tried again next time.
                    If Not Connected Then GoTo CleanUp

                    If gEmailUseGmail Then
                        imap.ExamineInbox()
                        ' The entries of imaplist, and of popList from GetAll, are used as UIDs
                        ' below; ExamineInbox opens the inbox read-only for this scan.
                        imaplist = imap.SearchFlag(Limilabs.Client.IMAP.Flag.All)
                        gMessCount = imaplist.Count
                    Else
                        popList = pop3.GetAll()
                        gMessCount = popList.Count
                    End If

                    If first = True Then
                        WriteMon("email", "Initializing email, found " & gMessCount.ToString & " messages")
                    Else
                        fDEBUG_EMAIL("Found messages, count: " & gMessCount.ToString)
                    End If

                    ' An empty server mailbox is the only case that clears gmlist, dropping every
                    ' entry with its handled flag; otherwise entries for messages gone from the
                    ' server stay listed.
                    If gMessCount = 0 Then
                        gmlist = New Specialized.OrderedDictionary
                    End If

                    gLastMessCount = gMessCount
                    Dim hdrs As String = ""

                    If gMessCount > 0 Then
                        ' New entries get mIndex values continuing from the current list size, and
                        ' index advances only when an Add succeeds, so mIndex matches the entry's
                        ' position in gmlist.
                        index = gmlist.Count
                        For i = 1 To gMessCount

                            Try

                                UIDStr = Nothing

                                ' i is the 1-based server position; lookups subtract one, and the
                                ' bounds checks skip positions a list does not have.
                                If gEmailUseGmail Then
                                    If imaplist Is Nothing Then Continue For
                                    If i > imaplist.Count Then Continue For
                                    Try
                                        UIDStr = imaplist(i - 1).ToString()

                                    Catch ex As Exception
                                        UIDStr = Nothing
                                    End Try

                                Else
                                    If popList Is Nothing Then Continue For
                                    If i > popList.Count Then Continue For
                                    Try
                                        UIDStr = popList(i - 1)
                                    Catch ex As Exception
                                        UIDStr = Nothing
                                    End Try
                                End If

                                If UIDStr Is Nothing Then Continue For
                                If String.IsNullOrEmpty(UIDStr.Trim) Then Continue For ' blank keys have been seen causing errors below

                                If Not gmlist.Contains("K" & UIDStr.Trim) Then ' and make certain we have not already read it


                                    If gEmailUseGmail Then

                                        m = New MailBuilder().CreateFromEml(imap.GetMessageByUID(UIDStr))


                                    Else

                                        ' Headers are fetched by the server position i, while the
                                        ' full message is fetched by UID.
                                        hdrs = System.Text.Encoding.Default.GetString(pop3.GetHeadersByNumber(i))
                                        m = New MailBuilder().CreateFromEml(pop3.GetMessageByUID(UIDStr))

                                    End If

                                    ' An unparsed message is never added, so its UID is tried
                                    ' again on the next pass.
                                    If m Is Nothing Then
                                        WriteMon("Warning", "Could not parse POP message " & i.ToString)
                                        Continue For
                                    End If


                                    email = New eMailEntry

                                    Try
                                        email.mFrom = JoinMailboxes(m.From)
                                    Catch ex As Exception
                                        email.mFrom = "Error extracting FROM address: " & ex.Message
                                    End Try
                                    email.mDate = m.Date.ToString
                                    email.mSubject = m.Subject
                                    email.id = m.MessageID
                                    email.mIndex = index
                                    email.server_index = i
                                    email.UID = UIDStr

                                    ' HTML mail stores both a text rendering and the raw HTML.
                                    ' Plain mail uses its text part, falls back to text taken from
                                    ' HTML when there is none, and keeps the HTML only if present.
                                    If m.IsHtml Then
                                        email.mBody = m.GetTextFromHtml()
                                        email.mBodyHTML = m.HtmlData.Text
                                    Else
                                        If Not m.TextData Is Nothing AndAlso Not m.TextData.Text Is Nothing Then
                                            email.mBody = m.TextData.Text
                                        Else
                                            email.mBody = m.GetTextFromHtml()
                                        End If
                                        If Not m.HtmlData Is Nothing Then email.mBodyHTML = m.HtmlData.Text

                                    End If


                                    fDEBUG_EMAIL("Found new message: " & CStr(email.mBody))


                                    Try
                                        ' Only the first To recipient is rendered; a message with
                                        ' none throws here, and the error text is stored as mTo.
                                        email.mTo = m.To(0).Render()
                                    Catch ex As Exception
                                        email.mTo = "Error extracting TO address: " & ex.Message
                                    End Try

                                    Try
                                        ' Add throws on a key already present; the entry is then
                                        ' dropped and index does not advance.
                                        gmlist.Add("K" & UIDStr, email)
                                        index = index + 1
                                    Catch ex As Exception
                                        ' If a message was already added, skip it
                                        email = Nothing
                                    End Try

                                End If

                            Catch ex As Exception
                                ' A failure on one message is logged and the loop goes on to the
                                ' next position.
                                WriteMon("Error", "Getting POP message header, count: " & gMessCount.ToString & " Index: " & i.ToString & " :" & ex.Message)
                            End Try
                        Next
                    End If

' Reached by the jump after a failed connection and after the scan; CloseConnection swallows its
' own errors, so closing an already closed connection does not throw.
CleanUp:
                    CloseConnection()
                    Catch
                        CloseConnection()
                        Throw
                    End Try

                End SyncLock

                ' The first pass that connects only sets a baseline: every entry is marked
                ' handled, so mail already on the server never reaches HandlePOP, and first stays
                ' True until a pass actually connects.
                If first = True Then
                    For i = 0 To gmlist.Count - 1
                        email = gmlist.Item(i)
                        If email Is Nothing Then Continue For
                        email.handled = True
                    Next
                    If Connected Then first = False
                Else
                    For i = 0 To gmlist.Count - 1
                        email = gmlist.Item(i)
                        If email Is Nothing Then Continue For
                        If email.handled = False Then
                            email.handled = True ' don't try this one again
                            fDEBUG_EMAIL("Triggering, message not handled, triggering index " & i & " id=" & gmlist.Item(i).mindex & " Subject=" & gmlist.Item(i).mSubject)
                            ' Because handled is set first, an exception from HandlePOP goes to
                            ' the outer Catch and that message is not retried; remaining unhandled
                            ' entries are triggered on the next pass.
                            HandlePOP(email)
                        End If
                    Next
                End If


wait:
                tNow = Now
                Do

                    ' Nothing here sets aevent, so WaitOne is a one-second pause with DoEvents
                    ' between pauses. The loop ends once gPOPCheckTime minutes have passed since
                    ' the pass ended, so a value of 5 starts passes about five minutes plus the
                    ' pass time apart.
                    aevent.WaitOne(1000)
                    Application.DoEvents()
                    If gPOPCheckTime > 0 Then
                        If Now.Subtract(tNow).TotalMinutes >= gPOPCheckTime Then Exit Do
                    End If
                Loop

            Catch ex As System.Threading.ThreadAbortException
                ' Rethrown so an abort from InitPOPClient is neither logged as an error nor
                ' followed by the retry wait.
                Throw
            Catch ex As Exception
                ' After any other failure the thread waits the same interval, without DoEvents,
                ' and then starts a new pass.
                WriteMon("Error", "Checking email: " & ex.Message)
                tNow = Now
                Do
                    aevent.WaitOne(1000)
                    If gPOPCheckTime > 0 Then
                        If Now.Subtract(tNow).TotalMinutes >= gPOPCheckTime Then Exit Do
                    End If
                Loop
            End Try

        Loop


    End Sub

    Private Function JoinMailboxes(mailboxes As IList(Of MailBox)) As String
        Dim separator As String = ","
        Dim list As New List(Of MailBox)(mailboxes)
        ' Formats each mailbox as "Name <address>" and joins them with a comma and no space; an
        ' empty name leaves a leading space before the bracket.
        Return String.Join(separator, list.ConvertAll(Function(x) String.Format("{0} <{1}>", x.Name, x.Address)).ToArray)
    End Function

    Private Function JoinAddresses(addresses As IList(Of MailAddress)) As String
        ' Recursive form that expands groups as "Group: members;, "; each item ends with ", ", so
        ' the result keeps a trailing separator.
        Dim sb As New StringBuilder
        For Each address As MailAddress In addresses
            If TypeOf address Is MailGroup Then
                Dim mailGroup As MailGroup = CType(address, MailGroup)
                sb.AppendFormat("{0}: {1};, ", mailGroup.Name, JoinAddresses(mailGroup.Addresses))
            End If
            If TypeOf address Is MailBox Then
                Dim mailBox As MailBox = CType(address, MailBox)
                sb.AppendFormat("{0} <{1}>, ", mailBox.Name, mailBox.Address)
            End If
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Errors are swallowed. For Gmail the Imap object is released, so the next use needs
    ''' OpenConnection; for POP the object is kept, and OpenConnection replaces it.
    ''' </summary>
    Private Sub CloseConnection()
        Try
            If gEmailUseGmail Then
                imap.Close()
                imap = Nothing
            Else
                pop3.Close()
            End If


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once logged in and False after logging any failure; with Gmail the POP host and
    ''' port settings are not used.
    ''' </summary>
    Private Function OpenConnection() As Boolean
        Dim Port As Integer
        Dim host As String = gPOPServer
        Dim ar() As String

        Port = 110

        If gEmailUseGmail = False Then
            If StringIsNullOrEmpty(gPOPServer) Then
                WriteMon("Error", "Cannot connect to POP or Imap email server, no host was specified in setup.")
                Return False
            End If
        End If

        Try

            If gEmailUseGmail = False Then
                ' A "host:port" value overrides gPOPPort: "host:995" gives host "host" and port
                ' 995. If the part after the colon is not a number, Convert throws before host is
                ' reassigned, so the port stays 110 and host keeps the whole string.
                If gPOPServer.Contains(":") Then
                    Try
                        ar = Split(gPOPServer, ":")
                        Port = Convert.ToInt32(ar(1))
                        host = ar(0)
                    Catch ex As Exception

                    End Try
                Else
                    If gPOPPort > 0 Then Port = gPOPPort
                End If
            End If

            If gEmailUseGmail Then
                Try

                    imap = New Imap()
                    imap.ConnectSSL("imap.gmail.com", 993) ' enforce 993 port for this connection
                    ' An account name without "@" gets "@gmail.com" appended before login.
                    imap.Login(IIf(gGmailUser.Contains("@"), gGmailUser, gGmailUser & "@gmail.com"), gGmailPass)
                Catch ex As Exception
                    WriteMon("Error", "Unable to log into Gmail server: " & ex.Message)
                    If ex.InnerException IsNot Nothing Then WriteMon("Error", "Unable to log into Gmail server, more info: " & ex.Message & ":Inner Exception: " & ex.InnerException.ToString)

                    CloseConnection()
                    Return False
                End Try

            Else
                pop3 = New Pop3

                ' A non-default port uses the overloads that take a port; port 110 calls the
                ' host-only overloads instead.
                If Not Port = 110 Then
                    Try
                        If gPOPUseSSL Then
                            pop3.ConnectSSL(host, Port)
                        Else
                            pop3.Connect(host, Port)
                        End If
                    Catch ex As Exception
                        ' Each connect is tried a second time with a new Pop3 object. If that also
                        ' fails it is only logged and execution reaches Login below, where any
                        ' exception goes to the outer Catch, which closes and returns False.
                        Try
                            pop3 = New Pop3
                            If gPOPUseSSL Then
                                pop3.ConnectSSL(host, Port)
                            Else
                                pop3.Connect(host, Port)
                            End If
                        Catch ex2 As Exception
                            WriteMon("Error", "Unable to connect to POP server(2) " & gPOPServer & " Error: " & ex2.Message)
                        End Try
                    End Try
                Else
                    Try
                        If gPOPUseSSL Then
                            pop3.ConnectSSL(host)
                        Else
                            pop3.Connect(host)
                        End If
                    Catch ex As Exception
                        Try
                            pop3 = New Pop3
                            If gPOPUseSSL Then
                                pop3.ConnectSSL(host)
                            Else
                                pop3.Connect(host)
                            End If
                        Catch ex2 As Exception
                            WriteMon("Error", "Unable to connect to POP server(3) " & gPOPServer & " Error: " & ex2.Message)
                        End Try
                    End Try
                End If

                pop3.Login(gPOPUsername, gPOPPassword)

            End If

        Catch ex As Exception
            WriteMon("Error", "Unable to connect to email server(1) " & gPOPServer & " Error: " & ex.Message)
            CloseConnection()
            Return False
        End Try

        Return True

    End Function

End Class
End Namespace
