' Manages the plugin's MyHS tunnel link and the local web clients multiplexed over it. Connect
' resolves ServerAddress, opens a ConnectionInfo to portnum, and returns True only once its
' TcpClient reports connected. Each local client is a WebServerConnectionInfo kept in the shared
' ConnectionInfo._HSWebServerClients table, keyed by integer id. Traffic and disconnects for a
' client go through that entry's own ConnectionInfo as TunnelMessage objects tagged with the id.
' DoMonitorConnections polls the same table to announce and drop dead clients.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports SyvoNia
Imports Scheduler

Namespace SyvoNia
Public Class MYHS_Client
    Public MyHSConnection As ConnectionInfo
    Private _ServerAddress As IPAddress
    Private _ConnectionMontior As System.Threading.Tasks.Task
    Public portnum As Integer
    Public ServerAddress As String = ""
    ''' <summary>
    ''' Set on every failed attempt and cleared on success, so the catch in Connect logs only the
    ''' first failure of a run.
    ''' </summary>
    Private ErrorConnecting As Boolean
    Private sw As New Stopwatch
    Public ServerList As New Dictionary(Of String, String)
    ''' <summary>
    ''' A configured TunnelServer setting wins and is logged as a warning; an empty setting or a
    ''' failed read falls back to the built-in host.
    ''' </summary>
    Public Function GetTunnelServerAddress() As String
        Dim add As String = ""
        Try
            add = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "TunnelServer", "")

            If add <> "" Then
                Global_Utils.WriteMon(ELogType.Warning, "HomeSeer", "MyHS tunnel server is set to " & add)
            End If
        Catch ex As Exception

        End Try
        If add = "" Then
            add = "tunnel-relay.example"
        End If
        Return add
    End Function

    Public Sub StartServer()
        sw.Start()
    End Sub

    ''' <summary>
    ''' A license ID of 0 stops the attempt before any network work.
    ''' </summary>
    Public Function Connect() As Boolean
        Try
            Dim val As Integer = clsRegister.GetLicenseID("hs4")
            If val = 0 Then
                Global_Utils.WriteMon(ELogType.Warning, "HomeSeer", "Unable to connect to MyHS service, license ID is 0. Please register the system with a valid license.")
                Return False
            End If
            ' A failed lookup is swallowed, so _ServerAddress keeps whatever it last held,
            ' possibly Nothing, and ConnectNow gets that value.
            Try
                Dim ipHostInfo As IPHostEntry = Dns.GetHostByName(ServerAddress)
                _ServerAddress = IPAddress.Parse(ipHostInfo.AddressList(0).ToString)
            Catch
            End Try
            If MyHSConnection Is Nothing Then
                MyHSConnection = New ConnectionInfo
            End If
            MyHSConnection.ConnectNow(_ServerAddress, portnum)

            If MyHSConnection.Client IsNot Nothing Then
                If MyHSConnection.Client.Connected = True Then
                    ' The link counts as up but unconfirmed: the ack flag and its start time are
                    ' set before ConnectionComplete runs.
                    Global_Utils.WriteMon("Info", "System connected to MyHS Service, waiting for acknowledge...", "", 0, "HomeSeer", 0, True, 0, 0)
                    MyHSConnection.WaitingForAck = True
                    MyHSConnection.WaitingForAckStart = Date.Now
                    MyHSConnection.ConnectionComplete()
                    ErrorConnecting = False
                    ' Goes through myhs.MyHSConnection, not the local MyHSConnection field.
                    myhs.MyHSConnection.SubscriptionRequest(True)
                Else
                    ErrorConnecting = True
                    Return False
                End If
            Else
                ErrorConnecting = True
                Return False
            End If

            Return True
        Catch ex As Exception
            If ErrorConnecting = False Then
                Global_Utils.WriteMon("Warning", "MyHS could not connect to server: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            ErrorConnecting = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Close errors are ignored, and the field is cleared so the next Connect builds a fresh
    ''' ConnectionInfo.
    ''' </summary>
    Public Sub Disconnect()
        Try
            If MyHSConnection IsNot Nothing Then
                MyHSConnection.Close()
            End If
            MyHSConnection = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tells the tunnel the client has gone, using the entry's own ConnectionInfo, then drops the
    ''' id from the shared table. The removal runs even if the entry was Nothing.
    ''' </summary>
    Public Sub DisconnectFromWebServer(ByVal id As Integer)
        Try
            Dim ci As WebServerConnectionInfo = ConnectionInfo._HSWebServerClients(id)
            If ci IsNot Nothing Then
                Dim tm As New TunnelMessage
                tm.Command = TunnelCommand.ClientDisconnected
                tm.ID = ci.id
                ci.info.StreamMessage(tm)
            End If
            Dim dummy As WebServerConnectionInfo = Nothing
            ConnectionInfo._HSWebServerClients.TryRemove(id, dummy)
        Catch ex As Exception
            Console.WriteLine("Error in DoReadData, StreamMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the raw bytes as ProxyTraffic tagged with the client's id. Unlike
    ''' DisconnectFromWebServer, the entry stays in the table.
    ''' </summary>
    Public Sub SendToMYHSFromWebServer(ByVal id As Integer, bData() As Byte)
        Try
            Dim ci As WebServerConnectionInfo = ConnectionInfo._HSWebServerClients(id)
            If ci IsNot Nothing Then
                Dim tm As New TunnelMessage

                tm.Command = TunnelCommand.ProxyTraffic
                tm.ID = ci.id
                tm.Data = bData
                Console.WriteLine("SendToMYHSFromWebServer bytes: " & bData.Length & " ID: " & id.ToString)
                ci.info.StreamMessage(tm)
            End If
        Catch ex As Exception
            Console.WriteLine("Error in DoReadData, StreamMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads its ConnectionInfo from the AsyncState of the _ConnectionMontior task. It loops
    ''' forever, sleeping 100 ms between passes.
    ''' </summary>
    Private Sub DoMonitorConnections()
        Dim myinfo As ConnectionInfo = _ConnectionMontior.AsyncState
        Try
            Dim _ConnectionInfo As WebServerConnectionInfo
            While True
                For Each Connection As Integer In ConnectionInfo._HSWebServerClients.Keys
                    Try
                        _ConnectionInfo = ConnectionInfo._HSWebServerClients(Connection)
                        If _ConnectionInfo IsNot Nothing Then
                            If _ConnectionInfo.Client IsNot Nothing Then
                                ' An entry with no TcpClient is neither reported nor removed.
                                If _ConnectionInfo.Client.Connected = True Then
                                    'connected still
                                Else
                                    Dim tm As New TunnelMessage
                                    tm.Command = TunnelCommand.ClientDisconnected
                                    tm.ID = Connection
                                    myinfo.StreamMessage(tm)
                                    Dim dummy As WebServerConnectionInfo = Nothing
                                    ConnectionInfo._HSWebServerClients.TryRemove(Connection, dummy)
                                    ' Leaves the pass after one removal, so at most one dead
                                    ' client is dropped per 100 ms. Three dead clients take three
                                    ' passes, about 300 ms.
                                    Exit For
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Error in monitoring connections:" & ex.Message)
                    End Try
                Next
                Threading.Thread.Sleep(100)
            End While
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "In MyHS monitor connections: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

End Class


''' <summary>
''' Per-client state for one local web connection. It holds the TCP client and stream, a read
''' buffer, and the tunnel ConnectionInfo its traffic is sent through.
''' </summary>
Public Class WebServerConnectionInfo
    Public id As Integer
    Public Client As TcpClient
    Public Stream As NetworkStream
    Public LastReadLength As Integer
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 64001 bytes.
    ''' </summary>
    Public Buffer(64000) As Byte
    Public info As ConnectionInfo
    ''' <summary>
    ''' Shared object a caller can lock around use of this client's stream.
    ''' </summary>
    Public StreamLock As New Object
    Public IsHSTouch As Boolean = False
    Public state As New StateObject
    Public content As String = ""
    Public user As String = ""
    Public pass As String = ""
End Class
End Namespace
