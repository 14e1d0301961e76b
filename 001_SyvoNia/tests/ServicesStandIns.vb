Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

' Stand-ins of the outside servers the services talk to, hosted in the test process on 127.0.0.1.

''' <summary>
''' Stand-in for the remote-access relay (the outside service can't be had): accepts a system,
''' sends REGISTER_OK, keeps what the system registers, answers its JSON requests (subscription,
''' cloud backup list, backup file preparation) and acknowledges file chunks. Frames are FD FE, an
''' Int32 length and a binary-serialized TunnelMessage whose data is encrypted with the tunnel's
''' key as the code holds it (a placeholder).
''' </summary>
Public Class TunnelRelayStandIn
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system choose a free loopback port; the constructor reads the chosen port
    ''' back into Port so tests know where to connect.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' One AES instance serves both directions: Send encrypts each outgoing Data with it and Read
    ''' decrypts each incoming Data. A client must use the same key, or the decrypted payloads will
    ''' not parse as UTF-8 JSON.
    ''' </summary>
    Private ReadOnly aes As New SyvoNia.AES("<tunnel-key>")
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Counts every TCP client accepted, incremented with Interlocked on the accept thread; a test
    ''' compares it before and after a call to show that no socket was opened.
    ''' </summary>
    Public Connections As Integer
    ''' <summary>
    ''' Holds the decoded text of the latest REGISTER message and stays Nothing until a system
    ''' registers, which tests poll for.
    ''' </summary>
    Public RegisterData As String
    ''' <summary>
    ''' Request names in order of arrival; a concurrent queue because every connection's own thread
    ''' enqueues into it.
    ''' </summary>
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of String)
    ''' <summary>
    ''' Read by Answer for both the backup list reply and the filename lookup of a preparation
    ''' request; tests fill it before the system asks.
    ''' </summary>
    Public ReadOnly CloudFiles As New List(Of SyvoNia.ConnectionInfo.BackupFilesListItem)

    ''' <summary>
    ''' The listener is started before the constructor returns, so a client may connect to Port at
    ''' once; the accept thread is a background thread, so it does not keep the test process alive.
    ''' </summary>
    Public Sub New()
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Each accepted client gets its own background thread. The loop ends only when AcceptTcpClient
    ''' throws, as it does once Dispose stops the listener, and that exception is swallowed.
    ''' </summary>
    Private Sub AcceptLoop()
        Try
            Do
                Dim c As TcpClient = listener.AcceptTcpClient()
                Interlocked.Increment(Connections)
                Dim t As New Thread(Sub() Serve(c))
                t.IsBackground = True
                t.Start()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' REGISTER_OK goes out unprompted, then frames are read until Read returns Nothing (peer
    ''' closed or bad marker) or something throws. Each reply reuses the request's ID so the client
    ''' can pair them.
    ''' </summary>
    Private Sub Serve(c As TcpClient)
        Try
            Dim s As NetworkStream = c.GetStream()
            Send(s, TunnelCommand.REGISTER_OK, 0, Nothing)
            Do
                Dim m As TunnelMessage = Read(s)
                If m Is Nothing Then Exit Do
                ' A message without data becomes an empty string: REGISTER then records "", while
                ' a JSON command's parse throws and closes the connection through the Catch.
                Dim text As String = If(m.Data Is Nothing, "", Encoding.UTF8.GetString(m.Data))
                Select Case m.Command
                    Case TunnelCommand.REGISTER
                        RegisterData = text
                    Case TunnelCommand.SV_JSON_REQUEST
                        ' The request carries its name under "request" and its own JSON as a
                        ' string under "request_json"; the reply echoes the name and nests
                        ' Answer's string under "response_json". Commands not listed here get no
                        ' reply.
                        Dim req As JObject = JObject.Parse(text)
                        Dim name As String = CStr(req("request"))
                        Requests.Enqueue(name)
                        Dim reply As New JObject(New JProperty("request", name), New JProperty("response_json", Answer(name, CStr(req("request_json")))))
                        Send(s, TunnelCommand.SV_JSON_RESPONSE, m.ID, Encoding.UTF8.GetBytes(reply.ToString()))
                    Case TunnelCommand.SV_FILE_UPLOAD
                        Dim chunk As JObject = JObject.Parse(text)
                        ' Every chunk is acknowledged with its own chunk number and Status 1; the
                        ' chunk's content is not kept.
                        Dim ack As New JObject(New JProperty("chunk", chunk("chunk")), New JProperty("Status", 1))
                        Send(s, TunnelCommand.SV_FILE_UPLOAD_RESPONSE, m.ID, Encoding.UTF8.GetBytes(ack.ToString()))
                End Select
            Loop
        Catch ex As Exception
        End Try
        ' Reached after a normal end and after any exception alike, so each served connection is
        ' closed.
        c.Close()
    End Sub

    ''' <summary>
    ''' Maps a request name to a JSON string: a fixed plan that points the tunnel server at loopback
    ''' with backups off, the CloudFiles list, or a preparation answer. Any other name gets "{}".
    ''' </summary>
    Private Function Answer(name As String, request_json As String) As String
        Select Case name
            Case "subscriptionrequest"
                Return JsonConvert.SerializeObject(New SyvoNia.ConnectionInfo.SubscriptionInfo With {
                    .Name = "Stand-in plan", .Systems = 1, .Enabled = 1, .TunnelServer = "127.0.0.1",
                    .BackupInterval = SyvoNia.ConnectionInfo.eBackupInterval.NoBackup})
            Case "backupfileslistrequest"
                Return JsonConvert.SerializeObject(New SyvoNia.ConnectionInfo.BackupFilesList With {.files = CloudFiles})
            Case "backupfilepreprequest"
                Dim fname As String = ""
                ' Example: with CloudFiles holding an entry "a.zip", request_json
                ' {"filename":"a.zip"} gives OK and {"filename":"b.zip"} gives FILE_NOT_FOUND.
                If Not String.IsNullOrEmpty(request_json) Then fname = CStr(JObject.Parse(request_json)("filename"))
                Dim found As Boolean = CloudFiles.Exists(Function(f) f.filename = fname)
                Return JsonConvert.SerializeObject(New SyvoNia.ConnectionInfo.BackupFilePrepResponse With {
                    .response = If(found, SyvoNia.ConnectionInfo.eBackupFilePrepResponse.OK, SyvoNia.ConnectionInfo.eBackupFilePrepResponse.FILE_NOT_FOUND)})
        End Select
        Return "{}"
    End Function

    ''' <summary>
    ''' Builds the whole frame in memory before one write: bytes 253 and 254, the body length as
    ''' four BitConverter bytes (machine byte order), then the body. A 120-byte body gives a
    ''' 126-byte frame. The SyncLock keeps concurrent writers on one stream from interleaving
    ''' frames.
    ''' </summary>
    Private Sub Send(s As NetworkStream, cmd As TunnelCommand, id As Integer, data As Byte())
        Dim m As New TunnelMessage With {.Command = cmd, .ID = id}
        ' Only Data is encrypted; Command and ID go as plain fields of the serialized message.
        If data IsNot Nothing Then m.Data = aes.Encrypt(data)
        Dim body As New MemoryStream
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bf.Serialize(body, m)
        Dim frame As New MemoryStream
        frame.WriteByte(253)
        frame.WriteByte(254)
        frame.Write(BitConverter.GetBytes(CInt(body.Length)), 0, 4)
        body.WriteTo(frame)
        SyncLock s
            s.Write(frame.ToArray(), 0, CInt(frame.Length))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Mirror of Send: a 6-byte head, then exactly the declared number of body bytes. A short read
    ''' or a wrong marker gives Nothing, and Serve ends; there is no attempt to resynchronise.
    ''' </summary>
    Private Function Read(s As NetworkStream) As TunnelMessage
        Dim head As Byte() = ReadExactly(s, 6)
        If head Is Nothing OrElse head(0) <> 253 OrElse head(1) <> 254 Then Return Nothing
        Dim body As Byte() = ReadExactly(s, BitConverter.ToInt32(head, 2))
        If body Is Nothing Then Return Nothing
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        ' A body holding some other type makes the CType throw, and Serve's Catch then closes the
        ' connection.
        Dim m As TunnelMessage = CType(bf.Deserialize(New MemoryStream(body)), TunnelMessage)
        If m.Data IsNot Nothing Then m.Data = aes.DecryptToBytes(m.Data)
        Return m
    End Function

    ''' <summary>
    ''' Loops because NetworkStream.Read may return fewer bytes than asked for; a return of 0 means
    ''' the peer closed, so Nothing is returned instead of a partial buffer. For n = 0 the loop does
    ''' not run and an empty array comes back.
    ''' </summary>
    Private Shared Function ReadExactly(s As NetworkStream, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = s.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ''' <summary>
    ''' Stopping the listener makes the pending AcceptTcpClient throw, which ends AcceptLoop;
    ''' connections already being served are not closed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class

''' <summary>
''' Stand-in for the outside servers that can't be had, on 127.0.0.1, one client at a time: an SMTP
''' sink that keeps each message's recipients and data, a POP3 mailbox holding the given messages
''' (uid, raw text; deletions apply at QUIT), or an RSS feed server that answers every GET with its feed.
''' </summary>
Public Class LocalServer
    Implements IDisposable

    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' The per-connection protocol, supplied by Smtp, Pop3 or Feed through the private constructor;
    ''' it gets a reader and a writer over the same socket.
    ''' </summary>
    Private ReadOnly session As Action(Of StreamReader, StreamWriter)
    Public ReadOnly Port As Integer

    Private Sub New(session As Action(Of StreamReader, StreamWriter))
        Me.session = session
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' One client at a time: the session runs on the accept thread, and the next client waits until
    ''' it returns and Using closes the socket. Because the Try wraps the whole loop, an exception
    ''' from a session also stops all further accepts.
    ''' </summary>
    Private Sub AcceptLoop()
        Try
            Do
                Using c As TcpClient = listener.AcceptTcpClient()
                    Dim s As NetworkStream = c.GetStream()
                    ' ASCII with CRLF line ends; AutoFlush puts each WriteLine on the wire at
                    ' once, as line protocols expect.
                    session(New StreamReader(s, Encoding.ASCII), New StreamWriter(s, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True})
                End Using
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub

    ''' <summary>
    ''' Adds one entry to the caller's list per DATA, with the recipients gathered since the last
    ''' MAIL, so the test can inspect it after sending.
    ''' </summary>
    Public Shared Function Smtp(received As List(Of ([To] As List(Of String), Data As String))) As LocalServer
        Return New LocalServer(
            Sub(r, w)
                w.WriteLine("220 localhost ready")
                Dim rcpt As New List(Of String)
                Dim line As String = r.ReadLine()
                Do While line IsNot Nothing
                    ' Only the first four characters decide. Unknown commands such as RSET or NOOP
                    ' get "250 ok" and have no effect.
                    Dim cmd As String = Left(line, 4).ToUpperInvariant()
                    Select Case cmd
                        Case "EHLO", "HELO"
                            ' A multi-line reply: "250-" continues and "250 " ends it. Only
                            ' 8BITMIME is advertised, so no AUTH or STARTTLS is offered.
                            w.WriteLine("250-localhost")
                            w.WriteLine("250 8BITMIME")
                        Case "MAIL"
                            rcpt.Clear()
                            w.WriteLine("250 ok")
                        Case "RCPT"
                            ' Takes the text after the first "<" and trims a trailing ">": "RCPT
                            ' TO:<x>" gives "x". With no "<", IndexOf gives -1, so the whole line
                            ' is kept.
                            rcpt.Add(line.Substring(line.IndexOf("<"c) + 1).TrimEnd(">"c))
                            w.WriteLine("250 ok")
                        Case "DATA"
                            w.WriteLine("354 go on")
                            Dim data As New StringBuilder
                            ' Reads until a line that is only "."; dot-stuffed lines are not
                            ' unescaped, and AppendLine ends each kept line with
                            ' Environment.NewLine.
                            line = r.ReadLine()
                            Do While line IsNot Nothing AndAlso line <> "."
                                data.AppendLine(line)
                                line = r.ReadLine()
                            Loop
                            ' ToList copies the recipients, so a later MAIL clearing rcpt leaves
                            ' this entry intact.
                            received.Add((rcpt.ToList(), data.ToString()))
                            w.WriteLine("250 queued")
                        Case "QUIT"
                            w.WriteLine("221 bye")
                            ' Return ends the session; the Using in AcceptLoop then closes the
                            ' connection.
                            Return
                        Case Else
                            w.WriteLine("250 ok")
                    End Select
                    line = r.ReadLine()
                Loop
            End Sub)
    End Function

    ''' <summary>
    ''' Message numbers are 1-based positions in the caller's list. Deletions are only marked during
    ''' the session and applied at QUIT, so a session dropped without QUIT leaves the list
    ''' unchanged.
    ''' </summary>
    Public Shared Function Pop3(box As List(Of (Uid As String, Raw As String))) As LocalServer
        Return New LocalServer(
            Sub(r, w)
                w.WriteLine("+OK ready")
                Dim deleted As New HashSet(Of Integer)
                Dim line As String = r.ReadLine()
                Do While line IsNot Nothing
                    Dim p As String() = line.Split(" "c)
                    Dim n As Integer = 0
                    ' n is the 1-based number from the first argument, left at 0 when it is
                    ' missing or not numeric; TOP's line count is not read.
                    If p.Length > 1 Then Integer.TryParse(p(1), n)
                    Select Case p(0).ToUpperInvariant()
                        Case "CAPA"
                            For Each l As String In {"+OK", "USER", "UIDL", "TOP", "."}
                                w.WriteLine(l)
                            Next
                        Case "STAT"
                            ' The size is the sum of the character lengths of Raw: two messages of
                            ' 20 and 22 characters give "+OK 2 42".
                            w.WriteLine("+OK " & box.Count & " " & box.Sum(Function(m) m.Raw.Length))
                        Case "UIDL"
                            w.WriteLine("+OK")
                            For i As Integer = 0 To box.Count - 1
                                w.WriteLine((i + 1) & " " & box(i).Uid)
                            Next
                            w.WriteLine(".")
                        Case "RETR", "TOP"
                            Dim raw As String = box(n - 1).Raw
                            ' TOP keeps only the headers, up to and including the CRLF that ends
                            ' the last header line. "Subject: two" CRLF CRLF "2" CRLF becomes
                            ' "Subject: two" CRLF.
                            If p(0).ToUpperInvariant() = "TOP" Then raw = raw.Substring(0, raw.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal) + 2)
                            w.WriteLine("+OK")
                            ' CRLF is folded to LF and split, so each line goes out through
                            ' WriteLine's CRLF. A line starting with "." gets an extra dot so the
                            ' client does not read it as the end marker; a Raw ending in CRLF
                            ' yields a final empty line.
                            For Each l As String In raw.Replace(vbCrLf, vbLf).Split(vbLf(0))
                                w.WriteLine(If(l.StartsWith("."), "." & l, l))
                            Next
                            w.WriteLine(".")
                        Case "DELE"
                            ' The HashSet makes a repeated DELE of the same number harmless.
                            deleted.Add(n - 1)
                            w.WriteLine("+OK")
                        Case "QUIT"
                            ' Highest index first, so one removal does not shift the positions
                            ' still to remove: marks 0 and 1 remove index 1, then index 0.
                            For Each i As Integer In deleted.OrderByDescending(Function(x) x)
                                box.RemoveAt(i)
                            Next
                            w.WriteLine("+OK bye")
                            Return
                        Case Else
                            w.WriteLine("+OK")
                    End Select
                    line = r.ReadLine()
                Loop
            End Sub)
    End Function

    ''' <summary>
    ''' Reads header lines up to the blank line or the end of the stream, ignores the method and
    ''' path, and answers every request with the same feed.
    ''' </summary>
    Public Shared Function Feed(rss As String) As LocalServer
        Return New LocalServer(
            Sub(r, w)
                Dim line As String
                Do
                    line = r.ReadLine()
                Loop While Not String.IsNullOrEmpty(line)
                Dim body As Byte() = Encoding.UTF8.GetBytes(rss)
                ' Content-Length counts UTF-8 bytes, not characters. The body therefore goes raw
                ' to BaseStream rather than through the ASCII writer, which would change non-ASCII
                ' characters. AutoFlush has already sent the header, so the body follows it in
                ' order.
                w.Write("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/rss+xml; charset=utf-8" & vbCrLf &
                        "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                w.BaseStream.Write(body, 0, body.Length)
            End Sub)
    End Function
End Class
