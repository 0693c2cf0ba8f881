' Replaces the M2Mqtt client library (namespace uPLibrary.Networking.M2Mqtt), written anew
' from the MQTT 3.1.1 specification (OASIS, 2014) and from the calls the plug-in makes.
' A plain MQTT 3.1.1 client over TCP, or TLS through SslStream when secure is True:
' CONNECT/CONNACK, PUBLISH at QoS 0/1/2 both ways (PUBACK, PUBREC/PUBREL/PUBCOMP),
' SUBSCRIBE/SUBACK, UNSUBSCRIBE/UNSUBACK, PINGREQ/PINGRESP keep-alive and DISCONNECT.
' Only the members the plug-in uses are here.

Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports uPLibrary.Networking.M2Mqtt.Messages

Namespace uPLibrary.Networking.M2Mqtt

    ''' <summary>TLS protocol to use when the client is secure. The values 0..4 are stored in
    ''' the plug-in's settings, so their order is fixed.</summary>
    Public Enum MqttSslProtocols
        None = 0
        SSLv3 = 1
        TLSv1_0 = 2
        TLSv1_1 = 3
        TLSv1_2 = 4
    End Enum

    Public Delegate Sub MqttMsgPublishEventHandler(sender As Object, e As MqttMsgPublishEventArgs)

    ''' <summary>
    ''' Unlike M2Mqtt, this client has no ConnectionClosed, MqttMsgPublished or MqttMsgSubscribed
    ''' events. A dropped connection shows only as IsConnected turning False, and outgoing QoS 1/2
    ''' completion is tracked only internally in mInflight.
    ''' </summary>
    Public Class MqttClient

        ' Control packet types (high nibble of the fixed header).
        Private Const T_CONNECT As Integer = 1
        Private Const T_CONNACK As Integer = 2
        Private Const T_PUBLISH As Integer = 3
        Private Const T_PUBACK As Integer = 4
        Private Const T_PUBREC As Integer = 5
        Private Const T_PUBREL As Integer = 6
        Private Const T_PUBCOMP As Integer = 7
        Private Const T_SUBSCRIBE As Integer = 8
        Private Const T_SUBACK As Integer = 9
        Private Const T_UNSUBSCRIBE As Integer = 10
        Private Const T_UNSUBACK As Integer = 11
        Private Const T_PINGREQ As Integer = 12
        Private Const T_PINGRESP As Integer = 13
        Private Const T_DISCONNECT As Integer = 14

        ''' <summary>Time allowed for the TCP connect, the TLS handshake and CONNACK.</summary>
        Private Const CONNECT_TIMEOUT_MS As Integer = 15000
        ''' <summary>Time Subscribe/Unsubscribe wait for SUBACK/UNSUBACK.</summary>
        Private Const ACK_TIMEOUT_MS As Integer = 15000

        Private Shared ReadOnly Clock As Stopwatch = Stopwatch.StartNew()

        Private ReadOnly mHost As String
        Private ReadOnly mPort As Integer
        Private ReadOnly mSecure As Boolean
        Private ReadOnly mCaCert As X509Certificate
        Private ReadOnly mClientCert As X509Certificate
        Private ReadOnly mSslProtocol As MqttSslProtocols
        Private ReadOnly mValidation As RemoteCertificateValidationCallback

        Private ReadOnly mStateLock As New Object
        Private ReadOnly mWriteLock As New Object
        Private mTcp As TcpClient
        Private mStream As Stream
        Private mConnected As Boolean
        Private mClosed As ManualResetEvent = New ManualResetEvent(True)
        Private mReceiveThread As Thread
        Private mKeepAliveThread As Thread

        Private mKeepAliveMs As Long
        Private mLastSendMs As Long
        Private mPingOutstanding As Boolean
        Private mPingSentMs As Long
        Private mNextId As Integer

        ' Outgoing QoS 1/2 messages awaiting PUBACK or PUBCOMP; value is the QoS.
        Private ReadOnly mInflight As New Dictionary(Of UShort, Byte)
        ' Incoming QoS 2 packet ids delivered but not yet released by PUBREL.
        Private ReadOnly mReceivedQos2 As New HashSet(Of UShort)
        ' SUBSCRIBE/UNSUBSCRIBE waiting for their acknowledgement.
        Private ReadOnly mAckWaiters As New Dictionary(Of UShort, ManualResetEvent)

        ''' <summary>Raised on the receive thread for each PUBLISH from the broker.</summary>
        Public Event MqttMsgPublishReceived As MqttMsgPublishEventHandler

        Public Sub New(brokerHostName As String, brokerPort As Integer, secure As Boolean,
                       caCert As X509Certificate, clientCert As X509Certificate,
                       sslProtocol As MqttSslProtocols,
                       userCertificateValidationCallback As RemoteCertificateValidationCallback)
            If String.IsNullOrEmpty(brokerHostName) Then Throw New ArgumentException("brokerHostName is empty")
            mHost = brokerHostName
            mPort = brokerPort
            mSecure = secure
            mCaCert = caCert
            mClientCert = clientCert
            mSslProtocol = sslProtocol
            mValidation = userCertificateValidationCallback
        End Sub

        ''' <summary>True from an accepted CONNACK until the connection is closed or lost.</summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                SyncLock mStateLock
                    Return mConnected
                End SyncLock
            End Get
        End Property

        ''' <summary>Opens the connection and sends CONNECT. Returns the CONNACK return code
        ''' (0 accepted, 1..5 refused; on refusal the connection is closed). Throws when the
        ''' broker cannot be reached or does not answer.</summary>
        Public Function Connect(clientId As String, username As String, password As String,
                                willRetain As Boolean, willQosLevel As Byte, willFlag As Boolean,
                                willTopic As String, willMessage As String,
                                cleanSession As Boolean, keepAlivePeriod As UShort) As Byte
            CloseConnection()
            If willFlag AndAlso willQosLevel > 2 Then Throw New ArgumentException("willQosLevel must be 0, 1 or 2")

            Dim tcp As TcpClient = Nothing
            Dim stream As Stream = Nothing
            Try
                tcp = OpenTcp()
                tcp.ReceiveTimeout = CONNECT_TIMEOUT_MS
                tcp.SendTimeout = CONNECT_TIMEOUT_MS
                stream = tcp.GetStream()
                If mSecure Then
                    Dim ssl As New SslStream(stream, False, New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate))
                    Dim certs As New X509CertificateCollection()
                    If mClientCert IsNot Nothing Then certs.Add(mClientCert)
                    ssl.AuthenticateAsClient(mHost, certs, ToSslProtocols(mSslProtocol), False)
                    stream = ssl
                End If

                ' Variable header: protocol name, level 4, flags, keep alive.
                Dim body As New MemoryStream()
                WriteString(body, "MQTT")
                ' The protocol level is always 4 (MQTT 3.1.1). M2Mqtt also lets the caller choose
                ' MQTT 3.1 through its ProtocolVersion property, which this stub does not have.
                body.WriteByte(4)
                Dim hasUser As Boolean = Not String.IsNullOrEmpty(username)
                Dim flags As Integer = 0
                If hasUser Then flags = flags Or &H80
                If hasUser AndAlso password IsNot Nothing Then flags = flags Or &H40
                If willFlag Then
                    flags = flags Or &H4 Or ((willQosLevel And 3) << 3)
                    If willRetain Then flags = flags Or &H20
                End If
                If cleanSession Then flags = flags Or &H2
                body.WriteByte(CByte(flags))
                body.WriteByte(CByte(keepAlivePeriod >> 8))
                body.WriteByte(CByte(keepAlivePeriod And &HFF))
                ' Payload: client id, will topic and message, user name, password.
                WriteString(body, If(clientId, ""))
                If willFlag Then
                    WriteString(body, If(willTopic, ""))
                    WriteBinary(body, Encoding.UTF8.GetBytes(If(willMessage, "")))
                End If
                If hasUser Then WriteString(body, username)
                If hasUser AndAlso password IsNot Nothing Then WriteBinary(body, Encoding.UTF8.GetBytes(password))

                Dim packet As Byte() = BuildPacket(T_CONNECT << 4, body.ToArray())
                stream.Write(packet, 0, packet.Length)
                stream.Flush()

                Dim header As Integer
                Dim reply As Byte() = ReadPacket(stream, header)
                If (header >> 4) <> T_CONNACK OrElse reply.Length <> 2 Then
                    Throw New IOException("MQTT: broker did not answer CONNECT with CONNACK")
                End If
                Dim code As Byte = reply(1)
                If code <> 0 Then
                    CloseQuietly(stream, tcp)
                    Return code
                End If

                tcp.ReceiveTimeout = 0
                tcp.SendTimeout = 0
                SyncLock mStateLock
                    mTcp = tcp
                    mStream = stream
                    mConnected = True
                    mClosed = New ManualResetEvent(False)
                    mKeepAliveMs = CLng(keepAlivePeriod) * 1000
                    mLastSendMs = Clock.ElapsedMilliseconds
                    mPingOutstanding = False
                    SyncLock mInflight
                        mInflight.Clear()
                        mReceivedQos2.Clear()
                    End SyncLock
                    mReceiveThread = New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "MQTT receive"}
                    mKeepAliveThread = New Thread(AddressOf KeepAliveLoop) With {.IsBackground = True, .Name = "MQTT keep-alive"}
                    mReceiveThread.Start(mClosed)
                    mKeepAliveThread.Start(mClosed)
                End SyncLock
                Return 0
            Catch ex As Exception
                CloseQuietly(stream, tcp)
                Dim reason As String = ex.Message
                If ex.GetBaseException() IsNot ex Then reason &= " (" & ex.GetBaseException().Message & ")"
                ' Every connect failure, including DNS, TCP, TLS and a missing CONNACK, surfaces
                ' here as an IOException. M2Mqtt instead wraps such failures in its own
                ' MqttConnectionException, so code that catches only that type would miss these.
                Throw New IOException("MQTT: connection to " & mHost & ":" & mPort.ToString & " failed: " & reason, ex)
            End Try
        End Function

        ''' <summary>Sends DISCONNECT and closes the connection.</summary>
        Public Sub Disconnect()
            If IsConnected Then
                Try
                    Send(BuildPacket(T_DISCONNECT << 4, New Byte() {}))
                Catch
                End Try
            End If
            CloseConnection()
        End Sub

        ''' <summary>Publishes a message; returns its message id. QoS 1 and 2 complete in the
        ''' background (PUBACK, or PUBREC/PUBREL/PUBCOMP).</summary>
        Public Function Publish(topic As String, message As Byte(), qosLevel As Byte, retain As Boolean) As UShort
            If String.IsNullOrEmpty(topic) Then Throw New ArgumentException("topic is empty")
            If topic.IndexOfAny(New Char() {"+"c, "#"c}) >= 0 Then Throw New ArgumentException("topic must not contain wildcards: " & topic)
            If qosLevel > 2 Then Throw New ArgumentException("qosLevel must be 0, 1 or 2")
            Dim id As UShort = NewId()
            Dim body As New MemoryStream()
            WriteString(body, topic)
            If qosLevel > 0 Then WriteId(body, id)
            If message IsNot Nothing Then body.Write(message, 0, message.Length)
            Dim header As Integer = (T_PUBLISH << 4) Or (CInt(qosLevel) << 1) Or If(retain, 1, 0)
            If qosLevel > 0 Then
                SyncLock mInflight
                    mInflight(id) = qosLevel
                End SyncLock
            End If
            Send(BuildPacket(header, body.ToArray()))
            Return id
        End Function

        ''' <summary>Subscribes to the topic filters and waits for SUBACK; returns the message id.</summary>
        Public Function Subscribe(topics As String(), qosLevels As Byte()) As UShort
            If topics Is Nothing OrElse topics.Length = 0 Then Throw New ArgumentException("no topics")
            If qosLevels Is Nothing OrElse qosLevels.Length <> topics.Length Then Throw New ArgumentException("topics and qosLevels differ in length")
            Dim id As UShort = NewId()
            Dim body As New MemoryStream()
            WriteId(body, id)
            For i As Integer = 0 To topics.Length - 1
                If String.IsNullOrEmpty(topics(i)) Then Throw New ArgumentException("empty topic filter")
                If qosLevels(i) > 2 Then Throw New ArgumentException("qosLevel must be 0, 1 or 2")
                WriteString(body, topics(i))
                body.WriteByte(qosLevels(i))
            Next
            SendAndWaitAck(id, BuildPacket((T_SUBSCRIBE << 4) Or 2, body.ToArray()), "SUBACK")
            Return id
        End Function

        ''' <summary>Unsubscribes from the topic filters and waits for UNSUBACK; returns the message id.</summary>
        Public Function Unsubscribe(topics As String()) As UShort
            If topics Is Nothing OrElse topics.Length = 0 Then Throw New ArgumentException("no topics")
            Dim id As UShort = NewId()
            Dim body As New MemoryStream()
            WriteId(body, id)
            For Each t As String In topics
                If String.IsNullOrEmpty(t) Then Throw New ArgumentException("empty topic filter")
                WriteString(body, t)
            Next
            SendAndWaitAck(id, BuildPacket((T_UNSUBSCRIBE << 4) Or 2, body.ToArray()), "UNSUBACK")
            Return id
        End Function

#Region "Connection"
        Private Function OpenTcp() As TcpClient
            Dim addresses As IPAddress()
            Dim ip As IPAddress = Nothing
            If IPAddress.TryParse(mHost, ip) Then
                addresses = New IPAddress() {ip}
            Else
                addresses = Dns.GetHostAddresses(mHost)
            End If
            Dim lastError As Exception = New IOException("no address for " & mHost)
            For Each addr As IPAddress In addresses
                Dim tcp As New TcpClient(addr.AddressFamily)
                Try
                    tcp.NoDelay = True
                    Dim ar As IAsyncResult = tcp.BeginConnect(addr, mPort, Nothing, Nothing)
                    If Not ar.AsyncWaitHandle.WaitOne(CONNECT_TIMEOUT_MS) Then
                        Throw New TimeoutException("timed out connecting to " & addr.ToString & ":" & mPort.ToString)
                    End If
                    tcp.EndConnect(ar)
                    Return tcp
                Catch ex As Exception
                    tcp.Close()
                    lastError = ex
                End Try
            Next
            Throw lastError
        End Function

        Private Shared Function ToSslProtocols(p As MqttSslProtocols) As SslProtocols
            Select Case p
                Case MqttSslProtocols.SSLv3 : Return SslProtocols.Ssl3
                Case MqttSslProtocols.TLSv1_0 : Return SslProtocols.Tls
                Case MqttSslProtocols.TLSv1_1 : Return SslProtocols.Tls11
                Case MqttSslProtocols.TLSv1_2 : Return SslProtocols.Tls12
                ' MqttSslProtocols.None is widened here to TLS 1.0, 1.1 and 1.2 combined. M2Mqtt
                ' maps None to SslProtocols.None and passes that to SslStream, leaving the choice
                ' to the framework.
                Case Else : Return SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12
            End Select
        End Function

        ''' <summary>Hands the broker certificate to the caller's callback (as an X509Certificate2,
        ''' which the plug-in's handler expects). Without a callback: accepted when there is no
        ''' error, or when the only error is the chain and it ends at the given CA certificate.</summary>
        Private Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            Dim cert2 As X509Certificate2 = TryCast(certificate, X509Certificate2)
            If cert2 Is Nothing AndAlso certificate IsNot Nothing Then cert2 = New X509Certificate2(certificate)
            If mValidation IsNot Nothing Then Return mValidation(sender, cert2, chain, errors)
            If errors = SslPolicyErrors.None Then Return True
            ' With no callback supplied, this stub still accepts a broker whose only fault is an
            ' untrusted chain, provided that chain ends at the given CA certificate. M2Mqtt on
            ' .NET hands the null callback straight to SslStream, whose default validation rejects
            ' any policy error.
            If errors <> SslPolicyErrors.RemoteCertificateChainErrors OrElse mCaCert Is Nothing OrElse cert2 Is Nothing Then Return False
            Dim ca As New X509Certificate2(mCaCert)
            Dim own As New X509Chain()
            own.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
            own.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
            own.ChainPolicy.ExtraStore.Add(ca)
            If Not own.Build(cert2) Then Return False
            Dim root As X509Certificate2 = own.ChainElements(own.ChainElements.Count - 1).Certificate
            Return String.Equals(root.Thumbprint, ca.Thumbprint, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Marks the client disconnected, closes the socket and wakes any waiters.</summary>
        Private Sub CloseConnection()
            Dim stream As Stream
            Dim tcp As TcpClient
            SyncLock mStateLock
                mConnected = False
                stream = mStream
                tcp = mTcp
                mStream = Nothing
                mTcp = Nothing
                mClosed.Set()
            End SyncLock
            CloseQuietly(stream, tcp)
            SyncLock mAckWaiters
                For Each w As ManualResetEvent In mAckWaiters.Values
                    w.Set()
                Next
            End SyncLock
        End Sub

        Private Shared Sub CloseQuietly(stream As Stream, tcp As TcpClient)
            Try
                If stream IsNot Nothing Then stream.Close()
            Catch
            End Try
            Try
                If tcp IsNot Nothing Then tcp.Close()
            Catch
            End Try
        End Sub
#End Region

#Region "Sending"
        Private Function NewId() As UShort
            Dim n As Integer = Interlocked.Increment(mNextId)
            Return CUShort(((n And &H7FFFFFFF) - 1) Mod 65535 + 1)
        End Function

        ''' <summary>Writes one whole packet; writes from different threads never interleave.
        ''' A write failure closes the connection and throws.</summary>
        Private Sub Send(packet As Byte())
            SyncLock mWriteLock
                Dim stream As Stream
                SyncLock mStateLock
                    stream = If(mConnected, mStream, Nothing)
                End SyncLock
                If stream Is Nothing Then Throw New IOException("MQTT: client is not connected")
                Try
                    stream.Write(packet, 0, packet.Length)
                    stream.Flush()
                    mLastSendMs = Clock.ElapsedMilliseconds
                Catch ex As Exception
                    CloseConnection()
                    Throw New IOException("MQTT: send failed: " & ex.Message, ex)
                End Try
            End SyncLock
        End Sub

        Private Sub SendAck(type As Integer, flags As Integer, id As UShort)
            Dim body As New MemoryStream()
            WriteId(body, id)
            Send(BuildPacket((type << 4) Or flags, body.ToArray()))
        End Sub

        ''' <summary>Sends SUBSCRIBE/UNSUBSCRIBE and waits for the matching acknowledgement. On the
        ''' receive thread itself (a call from the publish handler) it does not wait.</summary>
        Private Sub SendAndWaitAck(id As UShort, packet As Byte(), ackName As String)
            If Thread.CurrentThread Is mReceiveThread Then
                Send(packet)
                Return
            End If
            Dim waiter As New ManualResetEvent(False)
            SyncLock mAckWaiters
                mAckWaiters(id) = waiter
            End SyncLock
            Try
                Send(packet)
                If Not waiter.WaitOne(ACK_TIMEOUT_MS) Then Throw New TimeoutException("MQTT: no " & ackName & " for message " & id.ToString)
                If Not IsConnected Then Throw New IOException("MQTT: connection closed before " & ackName)
            Finally
                SyncLock mAckWaiters
                    mAckWaiters.Remove(id)
                End SyncLock
            End Try
        End Sub

        ''' <summary>Fixed header (type and flags, remaining length) followed by the body.</summary>
        Private Shared Function BuildPacket(header As Integer, body As Byte()) As Byte()
            Dim ms As New MemoryStream(body.Length + 5)
            ms.WriteByte(CByte(header And &HFF))
            Dim length As Integer = body.Length
            If length > 268435455 Then Throw New ArgumentException("MQTT packet too large")
            Do
                Dim digit As Integer = length Mod 128
                length \= 128
                If length > 0 Then digit = digit Or &H80
                ms.WriteByte(CByte(digit))
            Loop While length > 0
            ms.Write(body, 0, body.Length)
            Return ms.ToArray()
        End Function

        Private Shared Sub WriteString(ms As MemoryStream, s As String)
            WriteBinary(ms, Encoding.UTF8.GetBytes(s))
        End Sub

        Private Shared Sub WriteBinary(ms As MemoryStream, data As Byte())
            If data.Length > 65535 Then Throw New ArgumentException("MQTT string longer than 65535 bytes")
            ms.WriteByte(CByte(data.Length >> 8))
            ms.WriteByte(CByte(data.Length And &HFF))
            ms.Write(data, 0, data.Length)
        End Sub

        Private Shared Sub WriteId(ms As MemoryStream, id As UShort)
            ms.WriteByte(CByte(id >> 8))
            ms.WriteByte(CByte(id And &HFF))
        End Sub
#End Region

#Region "Receiving"
        ''' <summary>Reads one packet: returns its body, header gets the first byte.</summary>
        Private Shared Function ReadPacket(stream As Stream, ByRef header As Integer) As Byte()
            header = stream.ReadByte()
            If header < 0 Then Throw New EndOfStreamException("MQTT: connection closed by broker")
            Dim length As Integer = 0
            Dim multiplier As Integer = 1
            For i As Integer = 1 To 4
                Dim b As Integer = stream.ReadByte()
                If b < 0 Then Throw New EndOfStreamException("MQTT: connection closed by broker")
                length += (b And &H7F) * multiplier
                If (b And &H80) = 0 Then Exit For
                If i = 4 Then Throw New IOException("MQTT: malformed remaining length")
                multiplier *= 128
            Next
            Dim body(length - 1) As Byte
            Dim offset As Integer = 0
            While offset < length
                Dim n As Integer = stream.Read(body, offset, length - offset)
                If n <= 0 Then Throw New EndOfStreamException("MQTT: connection closed by broker")
                offset += n
            End While
            Return body
        End Function

        Private Shared Function ReadId(body As Byte(), offset As Integer) As UShort
            Return CUShort((CInt(body(offset)) << 8) Or body(offset + 1))
        End Function

        Private Sub ReceiveLoop(closedObj As Object)
            Dim closed As ManualResetEvent = DirectCast(closedObj, ManualResetEvent)
            Dim stream As Stream
            SyncLock mStateLock
                stream = mStream
            End SyncLock
            Try
                While stream IsNot Nothing AndAlso Not closed.WaitOne(0)
                    Dim header As Integer
                    Dim body As Byte() = ReadPacket(stream, header)
                    Select Case header >> 4
                        Case T_PUBLISH
                            HandlePublish(header, body)
                        Case T_PUBACK, T_PUBCOMP
                            SyncLock mInflight
                                mInflight.Remove(ReadId(body, 0))
                            End SyncLock
                        Case T_PUBREC
                            SendAck(T_PUBREL, 2, ReadId(body, 0))
                        Case T_PUBREL
                            Dim id As UShort = ReadId(body, 0)
                            SyncLock mInflight
                                mReceivedQos2.Remove(id)
                            End SyncLock
                            SendAck(T_PUBCOMP, 0, id)
                        Case T_SUBACK, T_UNSUBACK
                            Dim id As UShort = ReadId(body, 0)
                            SyncLock mAckWaiters
                                Dim w As ManualResetEvent = Nothing
                                If mAckWaiters.TryGetValue(id, w) Then w.Set()
                            End SyncLock
                        Case T_PINGRESP
                            mPingOutstanding = False
                        Case Else
                            ' Nothing else is expected from a broker after CONNACK; ignored.
                    End Select
                End While
            Catch
                ' Read error or end of stream: the connection is gone.
            End Try
            If Not closed.WaitOne(0) Then CloseConnection()
        End Sub

        Private Sub HandlePublish(header As Integer, body As Byte())
            Dim dup As Boolean = (header And &H8) <> 0
            Dim qos As Integer = (header >> 1) And 3
            Dim retain As Boolean = (header And 1) <> 0
            If qos = 3 Then Throw New IOException("MQTT: PUBLISH with QoS 3")
            Dim topicLength As Integer = (CInt(body(0)) << 8) Or body(1)
            Dim topic As String = Encoding.UTF8.GetString(body, 2, topicLength)
            Dim offset As Integer = 2 + topicLength
            Dim id As UShort = 0
            If qos > 0 Then
                id = ReadId(body, offset)
                offset += 2
            End If
            Dim payload(body.Length - offset - 1) As Byte
            Array.Copy(body, offset, payload, 0, payload.Length)

            Dim deliver As Boolean = True
            If qos = 2 Then
                ' Delivered once on the first PUBLISH; a resent one only gets PUBREC again.
                SyncLock mInflight
                    deliver = mReceivedQos2.Add(id)
                End SyncLock
            End If
            If deliver Then
                Try
                    ' Handlers run on the receive thread, so a slow handler stalls reading,
                    ' PUBACK/PUBREC and PINGRESP handling. M2Mqtt queues received messages and
                    ' raises this event from a separate dispatch thread.
                    RaiseEvent MqttMsgPublishReceived(Me, New MqttMsgPublishEventArgs(topic, payload, dup, CByte(qos), retain))
                Catch
                    ' A failing handler must not stop the receive thread.
                End Try
            End If
            If qos = 1 Then SendAck(T_PUBACK, 0, id)
            If qos = 2 Then SendAck(T_PUBREC, 0, id)
        End Sub

        ''' <summary>Sends PINGREQ when nothing was sent for the keep-alive period, and drops the
        ''' connection when PINGRESP does not come within another period.</summary>
        Private Sub KeepAliveLoop(closedObj As Object)
            Dim closed As ManualResetEvent = DirectCast(closedObj, ManualResetEvent)
            If mKeepAliveMs <= 0 Then Return
            While Not closed.WaitOne(250)
                Dim now As Long = Clock.ElapsedMilliseconds
                If mPingOutstanding Then
                    If now - mPingSentMs >= mKeepAliveMs Then
                        CloseConnection()
                        Return
                    End If
                ElseIf now - mLastSendMs >= mKeepAliveMs Then
                    mPingSentMs = now
                    mPingOutstanding = True
                    Try
                        Send(BuildPacket(T_PINGREQ << 4, New Byte() {}))
                    Catch
                        Return
                    End Try
                End If
            End While
        End Sub
#End Region

    End Class

End Namespace
