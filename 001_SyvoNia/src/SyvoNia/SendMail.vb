' Queues outgoing e-mail and delivers it over SMTP on a dedicated background thread, sending
' either through Gmail or through a configured server. ap runs on the caller's thread: it
' normalises the recipient list, applies replacement variables to the subject and body, enqueues
' an emailinfo and signals the shared event. The worker thread started in the constructor peeks at
' the head of the queue and passes it to SendMailReal, which builds the message and talks to the
' server. The returned result decides whether the job is dequeued, retried after a pause, or
' dropped. Because the head is only peeked, a job stays queued until an outcome removes it, so
' messages go out one at a time and in order.
Imports HomeSeerAPI
Imports System.IO
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Limilabs.Client
Imports Limilabs.Client.SMTP
Imports System.Text.RegularExpressions
Imports Scheduler
Imports System.Collections.Concurrent
Imports System.Security.Authentication
Imports System.Net.Security

Namespace SyvoNia
    Class SendMail

        ''' <summary>
        ''' Shared by all instances. ap sets it to wake a worker. When its queue is empty, the
        ''' worker resets it and then waits up to one second, so an idle worker still polls the
        ''' queue about once a second.
        ''' </summary>
        Public Shared MREV_Send As New Threading.ManualResetEvent(False)

        Public gSendMailThread As System.Threading.Thread

        ''' <summary>
        ''' Created lazily by whichever of ap or the worker first finds it Nothing. CompareExchange
        ''' makes racing callers end up with the same queue instead of each installing its own.
        ''' </summary>
        Public jobs As ConcurrentQueue(Of emailinfo)

        ''' <summary>
        ''' Only enqueues, so delivery errors surface later in the worker's log and never here. An
        ''' exception while preparing the job is logged with Erl() and the message is not queued.
        ''' </summary>
        Sub ap(smtp_to As String, smtp_from As String, smtp_subj As String, smtp_body As String, Optional mcc As String = "", Optional mbcc As String = "", Optional attach_path As String = "")

            Try

                Dim ei As New emailinfo

                Dim tmpTo As String = ""

                If smtp_to.Contains("<") And smtp_to.Contains(">") Then
                    Do
                        Dim em As String = smtp_to.Substring(smtp_to.IndexOf("<") + 1, (smtp_to.IndexOf(">") - smtp_to.IndexOf("<")) - 1)
                        If tmpTo = "" Then
                            tmpTo = em
                        Else
                            tmpTo &= ";" & em
                        End If
                        smtp_to = smtp_to.Substring(smtp_to.IndexOf(">") + 1)
                        If Not smtp_to.Contains("<") Then Exit Do
                    Loop
                    smtp_to = tmpTo
                End If

                ei.addr_to = smtp_to
                ei.addr_from = smtp_from
                ei.subject = ReplacementVariables(smtp_subj)
                ' A body containing "<html>" in any letter case calls ReplacementVariables with
                ' True as the second argument.
                If smtp_body.ToLower.Contains("<html>") Then
                    ei.body = ReplacementVariables(smtp_body, True)
                Else
                    ei.body = ReplacementVariables(smtp_body)
                End If

                ' Blank or whitespace-only attachment, Cc and Bcc values leave the emailinfo
                ' fields unset instead of storing empty text.
                If attach_path Is Nothing Then attach_path = ""
                If String.IsNullOrEmpty(attach_path.Trim()) Then
                Else
                    ei.file = attach_path
                End If

                If mcc Is Nothing Then mcc = ""
                If String.IsNullOrEmpty(mcc.Trim()) Then
                Else
                    ei.mcc = mcc
                End If

                If mbcc Is Nothing Then mbcc = ""
                If String.IsNullOrEmpty(mbcc.Trim()) Then
                Else
                    ei.mbcc = mbcc
                End If

                If jobs Is Nothing Then Threading.Interlocked.CompareExchange(jobs, New ConcurrentQueue(Of emailinfo), Nothing)

                jobs.Enqueue(ei)

                MREV_Send.Set()

            Catch ex As Exception

                WriteMon("Error", "Exception sending email(" & Erl() & "): " & ex.Message)

            End Try

        End Sub

        ''' <summary>
        ''' Loops until gInShutDown is set. ec counts consecutive Bad results for the job at the
        ''' head, and it is reset to zero whenever a job leaves the queue, so each message gets its
        ''' own retry budget.
        ''' </summary>
        Private Sub SendMailThread()

            Dim res As SendMailReal_Result

            Dim el As emailinfo
            Dim ec As Integer

            Do

                If gInShutDown Then Exit Sub

                If jobs Is Nothing Then Threading.Interlocked.CompareExchange(jobs, New ConcurrentQueue(Of emailinfo), Nothing)

                If (jobs.Count > 0) Then  'queue busy sending

                    Try

                        el = Nothing
                        ' TryPeek keeps the message at the head while it is being retried, so
                        ' later messages wait behind it rather than overtaking it.
                        If (jobs.TryPeek(el)) Then
                            If (el IsNot Nothing) Then
                                res = SendMailReal(el.addr_to, el.addr_from, el.subject, el.body, el.mcc, el.mbcc, el.file)
                                If (res = SendMailReal_Result.Good) Then  'took, dequeue it
                                    jobs.TryDequeue(el)
                                    ec = 0
                                ElseIf (res = SendMailReal_Result.Bad) Then
                                    ' The first three Bad results sleep ten seconds and retry the
                                    ' same job, and the fourth drops it. With the one-second pause
                                    ' below, attempts come about 11 seconds apart, so a failing
                                    ' message is given up after four attempts over roughly 33
                                    ' seconds plus send time.
                                    ec += 1
                                    If (ec >= 4) Then
                                        jobs.TryDequeue(el)
                                        ec = 0
                                        WriteMon("Warning", "Sending email To: " & el.addr_to & " aborted after 4 tries")
                                    Else
                                        Threading.Thread.Sleep(10000)
                                    End If
                                Else
                                    ' Bad_No_Retry drops the job at once, with no further
                                    ' attempts.
                                    jobs.TryDequeue(el)
                                    ec = 0
                                    WriteMon("Warning", "Sending email failed with an irrecoverable error - mail not sent.")
                                End If
                            End If
                        End If

                    Catch ex As Exception

                        ' An unexpected exception drops the head job, so a message that keeps
                        ' throwing cannot hold up the rest of the queue.
                        WriteMon("Error", "Exception sending E-Mail: " & ex.Message)
                        Try
                            jobs.TryDequeue(el)
                            ec = 0
                        Catch
                        End Try
                    End Try
                    ' A one-second pause after every handled item spaces out consecutive sends.
                    Threading.Thread.Sleep(1000)
                Else

                    Try

                        'wait for signalling or timeout
                        MREV_Send.Reset()
                        ' Resetting before the wait stops a signal left over from an
                        ' already-processed enqueue from making the wait return immediately.
                        MREV_Send.WaitOne(1000)

                    Catch
                    End Try

                End If

            Loop

        End Sub

        ''' <summary>
        ''' Each instance starts its own worker thread and owns its own queue, though all instances
        ''' share MREV_Send. The thread name carries the creation time.
        ''' </summary>
        Public Sub New()
            gSendMailThread = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.SendMailThread))
            gSendMailThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_E-Mail Sender"
            gSendMailThread.Start()
        End Sub

        ''' <summary>
        ''' A loose check: the text must be non-blank and contain "@". A semicolon list therefore
        ''' passes if any entry has "@".
        ''' </summary>
        Friend Function ValidAddress(sIN As String) As Boolean

            If sIN Is Nothing Then sIN = ""

            If String.IsNullOrEmpty(sIN.Trim()) Then Return False
            If Not sIN.Contains("@") Then Return False

            Return True

        End Function

        ''' <summary>
        ''' Accepts the server certificate only when there are no SSL policy errors. It is attached
        ''' only to the Gmail connection.
        ''' </summary>
        Private Sub ValidateCertificate(sender As Object, e As Limilabs.Client.ServerCertificateValidateEventArgs)

            Dim subj As String = e.Certificate.Subject

            If e.SslPolicyErrors = SslPolicyErrors.None Then
                e.IsValid = True
            Else
                e.IsValid = False
            End If

        End Sub

        ''' <summary>
        ''' The worker acts on each value: Good dequeues the job, Bad retries it up to four tries in
        ''' total, and Bad_No_Retry drops it immediately.
        ''' </summary>
        Friend Enum SendMailReal_Result
            Good = 1
            Bad = 2
            Bad_No_Retry = 3
        End Enum

        ''' <summary>
        ''' Builds and sends one message synchronously on the worker thread. It returns Bad_No_Retry
        ''' for problems that resending cannot change, such as having no usable recipient or a
        ''' message that cannot be built. It returns Bad for connection, login or server failures so
        ''' the worker can retry.
        ''' </summary>
        Friend Function SendMailReal(smtp_to As String, smtp_from As String, smtp_subj As String, smtp_body As String, mcc As String, mbcc As String, attach_path As String) As SendMailReal_Result
            Dim attachment_n As String
            Dim bAttachment As Boolean
            Dim bIsHTML As Boolean
            Dim smtpuser As String

            If attach_path Is Nothing Then attach_path = ""

            attach_path = attach_path.Trim()
            attachment_n = "attachment.txt"
            bAttachment = False
            bIsHTML = False
            smtpuser = ""

            'check to make sure the attachment exists
            If Not String.IsNullOrEmpty(attach_path.Trim()) Then
                ' The attachment path is tried as given first, then relative to gExePath. For
                ' example, "logs\x.txt" becomes gExePath\logs\x.txt. If neither file exists, the
                ' mail is sent without an attachment rather than failing.
                If System.IO.File.Exists(attach_path) Then
                    ' now create a new attachment to send with our e-mail
                    bAttachment = True
                    Try
                        attachment_n = System.IO.Path.GetFileName(attach_path)
                    Catch ex As Exception
                        attachment_n = "attachment.txt"
                    End Try
                Else
                    If (System.IO.File.Exists($"{gExePath}\{attach_path}")) Then
                        attach_path = $"{gExePath}\{attach_path}"
                        bAttachment = True
                        Try
                            attachment_n = System.IO.Path.GetFileName(attach_path)
                        Catch ex As Exception
                            attachment_n = "attachment.txt"
                        End Try
                    End If
                End If
            End If


            If gEmailUseGmail Then
                smtpuser = gGmailUser
                If (smtpuser.Contains("@") = False) Then smtpuser &= "@gmail.com"
            Else
                smtpuser = gSMTPUserName.Trim()
            End If

            If gSMTPDomain Is Nothing Then gSMTPDomain = ""
            If smtpuser Is Nothing Then smtpuser = ""

            If (smtp_from = "") Then smtp_from = gSMTPFrom

            'If the From is specified, we'll use that instead of generating one
            If ((smtp_from = "") = False) Then smtpuser = smtp_from

            If ((smtpuser.Contains("@")) = False) Then

                smtpuser &= "@" & gSMTPDomain.Trim()
            End If

            If ((smtpuser.Contains("@")) = False) Then WriteMon("Warning", "'eMail From' address does not appear to be valid (" & smtpuser & ") - check your eMail setup in HomeSeer and add a domain name if needed.")

            If smtp_to Is Nothing Then smtp_to = ""
            If mcc Is Nothing Then mcc = ""
            If mbcc Is Nothing Then mbcc = ""

            ' Gives up only when To, Cc and Bcc are all blank or all lack "@". One usable field is
            ' enough to continue.
            If (String.IsNullOrEmpty(smtp_to.Trim()) Or smtp_to.Contains("@") = False) Then
                If (String.IsNullOrEmpty(mcc.Trim()) Or mcc.Contains("@") = False) Then
                    If (String.IsNullOrEmpty(mbcc.Trim()) Or mbcc.Contains("@") = False) Then
                        WriteMon("Warning", "None of the email addresses appear to be valid for message '" & smtp_subj & "' - check your eMail message settings in HomeSeer.")
                        Return SendMailReal_Result.Bad_No_Retry
                    End If
                End If
            End If

            Dim builder As MailBuilder
            Dim email As IMail

            email = Nothing
            Try
                builder = New MailBuilder()
                ' Set from, to, subject, text or html, and attachment
                If (ValidAddress(smtpuser)) Then
                    builder.From.Add(New MailBox(smtpuser))
                End If

                ' Semicolon-separated lists, such as those ap builds from angle-bracket addresses,
                ' are split so that each part is added as a separate recipient.
                If (ValidAddress(smtp_to)) Then
                    If (smtp_to.Contains(";")) Then
                        Dim sa() As String = smtp_to.Split(";")
                        If sa.Count > 0 Then
                            For mctg As Integer = 0 To sa.Count - 1
                                builder.To.Add(New MailBox(sa(mctg)))
                            Next

                        End If

                    Else
                        builder.To.Add(New MailBox(smtp_to))
                    End If
                End If

                If (ValidAddress(mcc)) Then
                    If (mcc.Contains(";")) Then
                        Dim sa() As String = mcc.Split(";")
                        If sa.Count > 0 Then
                            For mctg As Integer = 0 To sa.Count - 1
                                builder.Cc.Add(New MailBox(sa(mctg)))
                            Next

                        End If
                    Else
                        builder.Cc.Add(New MailBox(mcc))
                    End If
                End If

                If (ValidAddress(mbcc)) Then
                    If (mbcc.Contains(";")) Then
                        Dim sa() As String = mbcc.Split(";")
                        If sa.Count > 0 Then
                            For mctg As Integer = 0 To sa.Count - 1
                                builder.Bcc.Add(New MailBox(sa(mctg)))
                            Next

                        End If
                    Else
                        builder.Bcc.Add(New MailBox(mbcc))
                    End If
                End If

                ' An empty or Nothing subject is sent as "(No Subject)".
                If Not String.IsNullOrEmpty(smtp_subj) Then
                    builder.Subject = smtp_subj
                Else
                    builder.Subject = "(No Subject)"
                End If

                ' An empty or Nothing body is sent as a single space of plain text. A
                ' whitespace-only body is replaced by gSMTPDefMess, and if that is blank too, the
                ' text is set empty. Any other body is tested for HTML tags.
                If Not String.IsNullOrEmpty(smtp_body) Then
                    Dim stmp As String = IIf(String.IsNullOrEmpty(smtp_body.Trim()), gSMTPDefMess, smtp_body)
                    If stmp Is Nothing Then stmp = ""
                    If String.IsNullOrEmpty(stmp.Trim()) Then
                        builder.Text = ""
                    Else

                        Dim isitHTML As Regex = Nothing
                        Try
                            ' Matches any tag-like token such as <br>, </p> or <a href="x">, so
                            ' one tag anywhere makes the whole body HTML. Text like "x < y" does
                            ' not match, because whitespace follows the "<".
                            isitHTML = New Regex("</?\w+((\s+\w+(\s*=\s*(?:"".*?""|'.*?'|[^'"">\s]+))?)+\s*|\s*)/?>")
                            If (isitHTML.IsMatch(stmp)) Then
                                bIsHTML = True
                            End If
                        Catch ex As Exception
                            ' This fallback applies only if the regex itself throws. In that case
                            ' the body counts as HTML only when it contains "<br>" followed by a
                            ' CRLF.
                            If stmp.Contains("<br>" & vbCrLf) Then
                                bIsHTML = True
                            Else
                                bIsHTML = False
                            End If
                        End Try

                        If bIsHTML Then
                            builder.Html = stmp
                        Else
                            builder.Text = stmp
                        End If

                    End If

                Else
                    builder.Text = " "
                End If

                ' Add attachment.
                If bAttachment = True Then
                    ' The attachment's file name is set to just the name part, so the local folder
                    ' path is not carried into the message.
                    builder.AddAttachment(attach_path).FileName = attachment_n
                End If

                email = builder.Create()

            Catch ex As Exception
                fDEBUG_EVENTS("Exception creating email for sending (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message)
                WriteMon("Error", "Exception creating email for sending (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message)
                ' A message that fails to build would fail the same way again, so the worker is
                ' told not to retry it.
                Return SendMailReal_Result.Bad_No_Retry
            End Try

            If (gEmailUseGmail) Then
                Try
                    Using smtp As New Smtp()
                        AddHandler smtp.ServerCertificateValidate, AddressOf Me.ValidateCertificate
                        ' Uses implicit SSL on port 465 with the certificate check above. The
                        ' login name gets "@gmail.com" appended when it lacks "@", matching how
                        ' the sender was derived.
                        smtp.ConnectSSL("smtp.gmail.com", 465)
                        smtp.UseBestLogin(IIf(gGmailUser.Contains("@"), gGmailUser, gGmailUser & "@gmail.com"), gGmailPass)

                        Dim status_gm As ISendMessageResult = smtp.SendMessage(email)
                        smtp.Close()

                        ' PartialSuccess is only logged as a warning and still ends in Good, so a
                        ' message that reached some recipients is never re-sent.
                        If (status_gm.Status = SendMessageStatus.Failure) Then
                            WriteMon("Error", "Failure sending email via GMail (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & status_gm.Status.Description())
                            Return SendMailReal_Result.Bad
                        ElseIf (status_gm.Status = SendMessageStatus.PartialSuccess) Then
                            WriteMon("Warning", "Email was only sent to some recipients. To: " & smtp_to)
                        End If
                    End Using
                Catch ex As Exception
                    Dim stemp As String = ex.Message.Replace("<", "")
                    fDEBUG_EVENTS("Exception sending email via GMail (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & stemp)
                    WriteMon("Error", "Exception sending email via GMail (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & stemp)
                    ' An exception whose text contains SMTP code 5.7.14 adds hints about the Gmail
                    ' account settings. Every exception here returns Bad, so the worker retries.
                    If (stemp.Contains("5.7.14")) Then

                        WriteMon("Error", "Enable less secure apps using this URL from a browser logged into your gmail account: https://www.google.com/settings/security/lesssecureapps")
                        WriteMon("Error", "Please note that 'less secure' simply means that the app saves your user/pass locally")
                    End If
                    Return SendMailReal_Result.Bad
                End Try
            Else

                Using smtp As New Smtp()
                    Try

                        ' SSL takes precedence when both flags are set. The TLS path connects in
                        ' plain text and upgrades with STARTTLS, restricted to TLS 1.2. Otherwise
                        ' the connection stays unencrypted. Login happens only when gSMTPUserName
                        ' is non-empty, whatever sender address was derived.
                        If gSMTPUseSSL Then
                            smtp.ConnectSSL(gSMTPServer, gSMTPPortNumber)
                        ElseIf gSMTPUseTLS Then
                            smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls12
                            smtp.Connect(gSMTPServer, gSMTPPortNumber)
                            smtp.StartTLS()
                        Else
                            smtp.Connect(gSMTPServer, gSMTPPortNumber)
                        End If

                        If gSMTPUserName <> "" Then
                            smtp.UseBestLogin(gSMTPUserName, gSMTPPassword)
                        End If


                        Dim status As ISendMessageResult = smtp.SendMessage(email)

                        smtp.Close()

                        ' As with Gmail, only Failure returns Bad. PartialSuccess logs a warning
                        ' and falls through to success.
                        If (status.Status = SendMessageStatus.Failure) Then
                            WriteMon("Error", "Failure sending email via " & gSMTPServer & " (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = Send reported a failure: " & status.Status.Description())
                            Return SendMailReal_Result.Bad
                        ElseIf (status.Status = SendMessageStatus.PartialSuccess) Then
                            WriteMon("Warning", "Email was only sent to some recipients. To: " & smtp_to)
                        End If

                    Catch ex As Exception
                        fDEBUG_EVENTS("Exception sending email via " & gSMTPServer & " (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message)
                        WriteMon("Error", "Exception sending email via " & gSMTPServer & " (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message)
                        Return SendMailReal_Result.Bad
                    End Try

                End Using

            End If

            ' The success log names the first non-blank of To, Cc and Bcc.
            If Not String.IsNullOrEmpty(smtp_to.Trim()) Then
                WriteMon("email", "Email successfully sent to " & smtp_to)
            ElseIf Not String.IsNullOrEmpty(mcc.Trim()) Then
                WriteMon("email", "Email successfully sent to " & mcc)
            ElseIf Not String.IsNullOrEmpty(mbcc.Trim()) Then
                WriteMon("email", "Email successfully sent to " & mbcc)
            Else
                WriteMon("email", "Email successfully sent.")
            End If

            Return SendMailReal_Result.Good
        End Function

    End Class

End Namespace
