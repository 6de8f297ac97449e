' A replacement for Com.AugustCellars.CoAP / COSE, written from how the TradfriSeer plug-in calls them:
' CoAP (RFC 7252) requests over DTLS 1.2 with a pre-shared key, through BouncyCastle.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Com.AugustCellars.CoAP.Net
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Tls
Imports Org.BouncyCastle.Tls.Crypto.Impl.BC
Imports PeterO.Cbor

Namespace Com.AugustCellars.COSE
    ''' <summary>A COSE key (RFC 8152): a map of labels to values.</summary>
    Public Class OneKey
        Private ReadOnly map As CBORObject = CBORObject.NewMap()
        Public Sub Add(label As CBORObject, value As CBORObject)
            map.Add(label, value)
        End Sub
        Default Public ReadOnly Property Item(label As CBORObject) As CBORObject
            Get
                Return map(label)
            End Get
        End Property
    End Class
    Public Class CoseKeyKeys
        Public Shared ReadOnly KeyType As CBORObject = CBORObject.FromObject(1)
    End Class
    Public Class CoseKeyParameterKeys
        Public Shared ReadOnly Octet_k As CBORObject = CBORObject.FromObject(-1)
    End Class
    Public Class GeneralValues
        Public Shared ReadOnly KeyType_Octet As CBORObject = CBORObject.FromObject(4)
    End Class
End Namespace

Namespace Com.AugustCellars.CoAP.Log
    Public Enum LogLevel
        None
    End Enum
    ''' <summary>Kept for the callers: this library logs nothing.</summary>
    Public Class LogManager
        Public Shared Property Level As LogLevel = LogLevel.None
    End Class
End Namespace

Namespace Com.AugustCellars.CoAP
    ''' <summary>
    ''' One CoAP message. Type: 0 CON, 1 NON, 2 ACK, 3 RST. Code: class * 32 + detail (1 GET, 3 PUT,
    ''' 69 = 2.05, 68 = 2.04, 132 = 4.04). Of the options only Uri-Path (11) is kept.
    ''' </summary>
    Public Class CoapMessage
        Public Property Type As Integer
        Public Property Code As Integer
        Public Property MessageId As Integer
        Public Property Token As Byte() = {}
        Public Property UriPath As New List(Of String)
        Public Property Payload As Byte() = {}

        Public Function Encode() As Byte()
            Dim o As New List(Of Byte) From {CByte(&H40 Or Type << 4 Or Token.Length), CByte(Code), CByte(MessageId >> 8 And 255), CByte(MessageId And 255)}
            o.AddRange(Token)
            Dim last = 0
            For Each segment In UriPath
                Dim value = Encoding.UTF8.GetBytes(segment)
                Dim at = o.Count
                o.Add(0)
                Dim delta = Nibble(o, 11 - last)
                o(at) = CByte(delta << 4 Or Nibble(o, value.Length))
                o.AddRange(value)
                last = 11
            Next
            If Payload.Length > 0 Then
                o.Add(255)
                o.AddRange(Payload)
            End If
            Return o.ToArray()
        End Function

        ' Appends the extended bytes that n needs and gives the 4-bit value standing for it.
        Private Shared Function Nibble(o As List(Of Byte), n As Integer) As Integer
            If n < 13 Then Return n
            If n < 269 Then
                o.Add(CByte(n - 13))
                Return 13
            End If
            o.Add(CByte((n - 269) >> 8))
            o.Add(CByte((n - 269) And 255))
            Return 14
        End Function

        Public Shared Function Decode(data As Byte()) As CoapMessage
            Dim tkl = data(0) And 15
            Dim m As New CoapMessage With {.Type = data(0) >> 4 And 3, .Code = data(1), .MessageId = CInt(data(2)) << 8 Or data(3)}
            m.Token = data.Skip(4).Take(tkl).ToArray()
            Dim i = 4 + tkl, number = 0
            While i < data.Length
                If data(i) = 255 Then
                    m.Payload = data.Skip(i + 1).ToArray()
                    Exit While
                End If
                Dim b = data(i)
                i += 1
                number += Extended(data, i, b >> 4)
                Dim length = Extended(data, i, b And 15)
                If number = 11 Then m.UriPath.Add(Encoding.UTF8.GetString(data, i, length))
                i += length
            End While
            Return m
        End Function

        Private Shared Function Extended(data As Byte(), ByRef i As Integer, n As Integer) As Integer
            If n = 13 Then
                i += 1
                Return data(i - 1) + 13
            ElseIf n = 14 Then
                i += 2
                Return (CInt(data(i - 2)) << 8 Or data(i - 1)) + 269
            End If
            Return n
        End Function
    End Class

    Public Class Response
        Private ReadOnly message As CoapMessage
        Friend Sub New(m As CoapMessage)
            message = m
        End Sub
        ''' <summary>The payload as UTF-8 text; "" when there is none.</summary>
        Public ReadOnly Property PayloadString As String
            Get
                Return Encoding.UTF8.GetString(message.Payload)
            End Get
        End Property
        ''' <summary>True when the peer answered with RST.</summary>
        Public ReadOnly Property IsRejected As Boolean
            Get
                Return message.Type = 3
            End Get
        End Property
    End Class

    Public Class Request
        Friend ReadOnly Code As Integer
        Friend Payload As Byte() = {}
        Private deadline As Long
        Private result As Response
        Private ReadOnly done As New ManualResetEventSlim()

        Public Property URI As Uri
        Public Property EndPoint As CoAPEndPoint
        ''' <summary>Milliseconds before the first resend; the wait doubles after each.</summary>
        Public Property AckTimeout As Integer = 2000

        Private Sub New(code As Integer)
            Me.Code = code
        End Sub
        Public Shared Function NewGet() As Request
            Return New Request(1)
        End Function
        Public Shared Function NewPut() As Request
            Return New Request(3)
        End Function
        Public Sub SetPayload(text As String)
            Payload = Encoding.UTF8.GetBytes(text)
        End Sub

        ''' <summary>Sends on a thread of its own (not the pool, which blocked callers could starve).</summary>
        Public Sub Send()
            ' Resends repeat until the deadline, and each waits exactly twice as long as the last.
            ' At the default 2000 ms, the resends fall at 2, 6, 14 and 30 s, and this deadline
            ' falls at 62 s (31 = 1 + 2 + 4 + 8 + 16). WaitForResponse moves the deadline, though,
            ' and resends then go on until it passes. The library instead picks the first wait at
            ' random, up to 1.5 times AckTimeout, and stops after four resends.
            Interlocked.Exchange(deadline, Environment.TickCount64 + 31L * AckTimeout)
            Dim ep = EndPoint
            Dim t As New Thread(Sub()
                                    Try
                                        result = ep.Exchange(Me)
                                    Catch
                                    End Try
                                    done.Set()
                                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        ''' <summary>The response, or Nothing on time-out or failure. Ends the exchange either way.</summary>
        Public Function WaitForResponse(millis As Integer) As Response
            Interlocked.Exchange(deadline, Environment.TickCount64 + millis)
            Dim ok = done.Wait(millis)
            Interlocked.Exchange(deadline, 0)
            Return If(ok, result, Nothing)
        End Function

        Friend ReadOnly Property Remaining As Long
            Get
                Return Interlocked.Read(deadline) - Environment.TickCount64
            End Get
        End Property
    End Class
End Namespace

Namespace Com.AugustCellars.CoAP.Net
    Public MustInherit Class CoAPEndPoint
        Public Overridable Sub Start()
        End Sub
        Public Overridable Sub [Stop]()
        End Sub
        Friend MustOverride Function Exchange(request As Request) As Response
    End Class
End Namespace

Namespace Com.AugustCellars.CoAP.DTLS
    ''' <summary>PSK = the key's Octet_k. The session is made on first use and kept; one request at a time.</summary>
    Public Class DTLSClientEndPoint
        Inherits CoAPEndPoint

        Private ReadOnly psk As Byte()
        Private ReadOnly gate As New Object
        Private link As UdpLink
        Private session As DtlsTransport
        Private messageId As Integer = New Random().Next(65536)

        Public Sub New(key As COSE.OneKey)
            psk = key(COSE.CoseKeyParameterKeys.Octet_k).GetByteString()
        End Sub

        Public Overrides Sub [Stop]()
            SyncLock gate
                Close()
            End SyncLock
        End Sub

        Private Sub Close()
            Try
                session?.Close()
            Catch
            End Try
            link?.Close()
            session = Nothing
            link = Nothing
        End Sub

        Friend Overrides Function Exchange(request As Request) As Response
            Do Until Monitor.TryEnter(gate, 50)
                If request.Remaining <= 0 Then Return Nothing
            Loop
            Try
                Return Talk(request)
            Catch
                Close()
                Return Nothing
            Finally
                Monitor.Exit(gate)
            End Try
        End Function

        Private Function Talk(request As Request) As Response
            Dim uri = request.URI
            Dim remote As New IPEndPoint(Dns.GetHostAddresses(uri.DnsSafeHost)(0), If(uri.Port > 0, uri.Port, 5684))
            If session IsNot Nothing AndAlso Not remote.Equals(link.Remote) Then Close()
            If session Is Nothing Then
                link = New UdpLink(remote)
                link.Current = request
                session = New DtlsClientProtocol().Connect(New PskClient(psk.Clone()), link) ' BouncyCastle wipes the key after use
            End If
            link.Current = request

            messageId = (messageId + 1) And &HFFFF
            Dim token = New Byte(3) {}
            Random.Shared.NextBytes(token)
            Dim message As New CoapMessage With {.Type = 0, .Code = request.Code, .MessageId = messageId, .Token = token, .Payload = request.Payload}
            message.UriPath.AddRange(uri.AbsolutePath.Split("/"c, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) System.Uri.UnescapeDataString(s)))
            Dim data = message.Encode()

            Dim buffer(session.GetReceiveLimit() - 1) As Byte
            Dim wait As Long = request.AckTimeout
            Dim resendAt = Environment.TickCount64 + wait
            session.Send(data, 0, data.Length)
            Do
                Dim left = request.Remaining
                If left <= 0 Then
                    Close() ' no answer: the gateway may have lost the session, so make a new one next time
                    Return Nothing
                End If
                Dim untilResend = resendAt - Environment.TickCount64
                If untilResend <= 0 Then
                    session.Send(data, 0, data.Length)
                    wait *= 2
                    resendAt = Environment.TickCount64 + wait
                    Continue Do
                End If
                Dim n = session.Receive(buffer, 0, buffer.Length, CInt(Math.Min(left, untilResend)))
                If n < 4 Then Continue Do
                Dim answer = CoapMessage.Decode(buffer.Take(n).ToArray())
                ' Only two answers end the wait: an RST with the same message ID, or an ACK that
                ' carries the response together with the same ID and token. The library also
                ' accepts a separate response, where the response follows later in a message of
                ' its own after an empty ACK. This stub never matches such a response, so the wait
                ' simply runs out.
                If answer.MessageId = messageId AndAlso (answer.Type = 3 OrElse (answer.Type = 2 AndAlso answer.Token.SequenceEqual(token))) Then
                    Return New Response(answer)
                End If
            Loop
        End Function

        Private Class PskClient
            Inherits PskTlsClient
            Public Sub New(psk As Byte())
                MyBase.New(New BcTlsCrypto(New SecureRandom()), Encoding.UTF8.GetBytes("TradfriSeer"), psk)
            End Sub
            Protected Overrides Function GetSupportedVersions() As ProtocolVersion()
                Return ProtocolVersion.DTLSv12.Only()
            End Function
        End Class

        ''' <summary>A UDP socket to one host; reads never wait past the current request's time.</summary>
        Private Class UdpLink
            Implements DatagramTransport
            Public ReadOnly Remote As IPEndPoint
            Public Current As Request
            Private ReadOnly socket As Socket

            Public Sub New(remote As IPEndPoint)
                Me.Remote = remote
                socket = New Socket(remote.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                socket.Connect(remote)
            End Sub
            Public Function GetReceiveLimit() As Integer Implements DatagramReceiver.GetReceiveLimit
                Return 1500
            End Function
            Public Function GetSendLimit() As Integer Implements DatagramSender.GetSendLimit
                Return 1400
            End Function
            Public Function Receive(buf() As Byte, off As Integer, len As Integer, waitMillis As Integer) As Integer Implements DatagramReceiver.Receive
                Dim left = Current.Remaining
                If left <= 0 Then Throw New IOException("time is up") ' BouncyCastle would take TlsTimeoutException as 'nothing yet'
                If Not socket.Poll(TimeSpan.FromMilliseconds(Math.Min(waitMillis, left)), SelectMode.SelectRead) Then Return -1
                Return socket.Receive(buf, off, len, SocketFlags.None)
            End Function
            Public Sub Send(buf() As Byte, off As Integer, len As Integer) Implements DatagramSender.Send
                socket.Send(buf, off, len, SocketFlags.None)
            End Sub
            Public Sub Close() Implements TlsCloseable.Close
                socket.Close()
            End Sub
        End Class
    End Class
End Namespace
