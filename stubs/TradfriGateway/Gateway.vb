' A stand-in for the IKEA Trådfri gateway device: answers CoAP over DTLS 1.2 with a pre-shared key
' on UDP port 5684 from a JSON state file of paths and objects, kept in memory.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Com.AugustCellars.CoAP
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Tls
Imports Org.BouncyCastle.Tls.Crypto.Impl.BC

Public Class Gateway
    Implements IDisposable

    ''' <summary>Path (e.g. "/15001/65537") to object. SyncLock it to read or change it.</summary>
    Public ReadOnly Property State As New Dictionary(Of String, JObject)
    Private ReadOnly psk As Byte()
    Private ReadOnly local As IPEndPoint
    Private socket As Socket
    Private ReadOnly peers As New Dictionary(Of String, Peer)

    Public Sub New(key As String, stateFile As String, Optional address As String = "127.0.0.1")
        psk = Encoding.UTF8.GetBytes(key)
        Dim ip = IPAddress.Parse(address)
        If Not IPAddress.IsLoopback(ip) Then Throw New ArgumentException("only loopback addresses", NameOf(address))
        local = New IPEndPoint(ip, 5684)
        For Each p In JObject.Parse(File.ReadAllText(stateFile)).Properties()
            State(p.Name) = p.Value
        Next
    End Sub

    Public Sub Start()
        socket = New Socket(local.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
        socket.Bind(local)
        Dim t As New Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start(socket)
    End Sub

    Public Sub [Stop]()
        socket?.Close()
        socket = Nothing
        SyncLock peers
            For Each p In peers.Values
                p.Dead = True
            Next
            peers.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ' Hands each datagram to its sender's session; a ClientHello starts a new one unless a
    ' handshake from that address and port is still going on.
    Private Sub Listen(o As Object)
        Dim s = CType(o, Socket)
        Dim buffer(65535) As Byte
        Do
            Dim from As EndPoint = New IPEndPoint(local.Address, 0)
            Dim n As Integer
            Try
                n = s.ReceiveFrom(buffer, from)
            Catch
                If socket IsNot s Then Return
                Continue Do
            End Try
            Dim data = buffer.Take(n).ToArray()
            Dim hello = n > 13 AndAlso data(0) = 22 AndAlso data(3) = 0 AndAlso data(4) = 0 AndAlso data(13) = 1
            Dim name = from.ToString()
            SyncLock peers
                Dim p As Peer = Nothing
                peers.TryGetValue(name, p)
                If hello AndAlso (p Is Nothing OrElse p.Ready OrElse p.Dead) Then
                    If p IsNot Nothing Then p.Dead = True
                    p = New Peer(Me, s, CType(from, IPEndPoint))
                    peers(name) = p
                End If
                If p IsNot Nothing AndAlso Not p.Dead Then p.Inbox.Add(data)
            End SyncLock
        Loop
    End Sub

    ''' <summary>The answer to one CoAP request, or Nothing for what needs none.</summary>
    Private Function Answer(from As IPEndPoint, data As Byte()) As Byte()
        Dim request = CoapMessage.Decode(data)
        ' Non-confirmable requests get no reply at all here, whereas CoAP answers a
        ' non-confirmable request with a non-confirmable response.
        If request.Type <> 0 Then Return Nothing
        Dim path = "/" & String.Join("/", request.UriPath)
        Dim body = Encoding.UTF8.GetString(request.Payload)
        ' Every method other than GET and PUT falls through to 4.04, so the real gateway's POST
        ' for registering a client identity is not offered.
        Dim reply As New CoapMessage With {.Type = 2, .MessageId = request.MessageId, .Token = request.Token, .Code = 132}
        Dim text = ""
        SyncLock State
            Dim found As JObject = Nothing
            Try
                ' The Observe option is not read: each GET gets one answer and no later
                ' notifications, unlike the real gateway, which pushes changes to observers.
                If request.Code = 1 AndAlso State.TryGetValue(path, found) Then
                    reply.Code = 69
                    text = found.ToString(Formatting.None)
                ElseIf request.Code = 1 Then
                    Dim children = State.Keys.Where(Function(k) k.StartsWith(path & "/")) _
                        .Select(Function(k) k.Substring(path.Length + 1).Split("/"c)(0)).Distinct() _
                        .OrderBy(Function(k) k.Length).ThenBy(Function(k) k, StringComparer.Ordinal).ToList()
                    If children.Count > 0 Then
                        reply.Code = 69
                        text = "[" & String.Join(",", children) & "]"
                    End If
                ElseIf request.Code = 3 AndAlso State.TryGetValue(path, found) Then
                    ' A PUT on a group only merges into the group's own object. The real gateway
                    ' also carries switching, dimming and scenes over to the group's lights, so
                    ' here their paths keep the old values.
                    found.Merge(JObject.Parse(body), New JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Merge})
                    reply.Code = 68
                End If
            Catch ex As JsonException
                reply.Code = 128
                text = ex.Message
            End Try
        End SyncLock
        reply.Payload = Encoding.UTF8.GetBytes(text)
        Dim method = If(request.Code = 1, "GET", If(request.Code = 3, "PUT", "code " & request.Code))
        Console.WriteLine($"{from} {method} {path} {body} -> {reply.Code >> 5}.{reply.Code And 31:00} {text}")
        Return reply.Encode()
    End Function

    ''' <summary>One client's DTLS session, fed datagrams by Listen.</summary>
    Private Class Peer
        Implements DatagramTransport
        Public ReadOnly Inbox As New BlockingCollection(Of Byte())
        Public Ready, Dead As Boolean
        Private ReadOnly gateway As Gateway
        Private ReadOnly socket As Socket
        Private ReadOnly remote As IPEndPoint

        Public Sub New(gateway As Gateway, socket As Socket, remote As IPEndPoint)
            Me.gateway = gateway
            Me.socket = socket
            Me.remote = remote
            Dim t As New Thread(AddressOf Run) With {.IsBackground = True}
            t.Start()
        End Sub

        Private Sub Run()
            Try
                Dim protocol As New DtlsServerProtocol() With {.VerifyRequests = False}
                Dim session = protocol.Accept(New PskServer(gateway.psk), Me)
                Ready = True
                Dim buffer(session.GetReceiveLimit() - 1) As Byte
                Do Until Dead
                    Dim n = session.Receive(buffer, 0, buffer.Length, 1000)
                    If n < 4 Then Continue Do
                    Dim reply = gateway.Answer(remote, buffer.Take(n).ToArray())
                    If reply IsNot Nothing Then session.Send(reply, 0, reply.Length)
                Loop
            Catch ex As Exception
                Console.WriteLine($"{remote} session ended: {ex.Message}")
            Finally
                Dead = True
            End Try
        End Sub

        Public Function GetReceiveLimit() As Integer Implements DatagramReceiver.GetReceiveLimit
            Return 1500
        End Function
        Public Function GetSendLimit() As Integer Implements DatagramSender.GetSendLimit
            Return 1400
        End Function
        Public Function Receive(buf() As Byte, off As Integer, len As Integer, waitMillis As Integer) As Integer Implements DatagramReceiver.Receive
            If Dead Then Throw New IOException("session replaced or stopped")
            Dim data As Byte() = Nothing
            If Not Inbox.TryTake(data, waitMillis) Then Return -1
            Dim n = Math.Min(len, data.Length)
            Array.Copy(data, 0, buf, off, n)
            Return n
        End Function
        Public Sub Send(buf() As Byte, off As Integer, len As Integer) Implements DatagramSender.Send
            socket.SendTo(buf, off, len, SocketFlags.None, remote)
        End Sub
        Public Sub Close() Implements TlsCloseable.Close
            Dead = True
        End Sub
    End Class

    Private Class PskServer
        Inherits PskTlsServer
        Public Sub New(psk As Byte())
            MyBase.New(New BcTlsCrypto(New SecureRandom()), New Keys(psk))
        End Sub
        Protected Overrides Function GetSupportedVersions() As ProtocolVersion()
            Return ProtocolVersion.DTLSv12.Only()
        End Function
        Public Overrides Function GetHandshakeTimeoutMillis() As Integer
            Return 10000
        End Function
    End Class

    ''' <summary>Takes any identity; the key is the gateway's.</summary>
    Private Class Keys
        Implements TlsPskIdentityManager
        Private ReadOnly psk As Byte()
        Public Sub New(psk As Byte())
            Me.psk = psk
        End Sub
        Public Function GetHint() As Byte() Implements TlsPskIdentityManager.GetHint
            Return Nothing
        End Function
        ''' <summary>
        ''' The real gateway only accepts identities registered with it. Here a client can skip
        ''' registration and still finish the handshake.
        ''' </summary>
        Public Function GetPsk(identity As Byte()) As Byte() Implements TlsPskIdentityManager.GetPsk
            Return psk.Clone() ' BouncyCastle wipes the key it is given after use
        End Function
    End Class
End Class
