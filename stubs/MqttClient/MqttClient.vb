' Stand-in MQTT client: a small MQTT 3.1.1 client over TCP (connect, subscribe, publish, ping,
' disconnect; QoS 0 only), since no MQTT client package loads on net48.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace MqttClient

    Public Class MqttClient
        Private Const KeepAliveSeconds As Integer = 30

        Private ReadOnly Client As New TcpClient()
        Private Stream As NetworkStream
        Private ReadOnly WriteLock As New Object()
        Private ReadOnly Acks As New AutoResetEvent(False)
        Private PingTimer As Timer
        Private PacketId As UShort

        ''' <summary>Raised on the reader thread for each PUBLISH that arrives.</summary>
        Public Event MessageReceived(topic As String, payload As Byte())

        ''' <summary>Opens the link and waits for the broker's CONNACK; throws when refused.</summary>
        Public Sub Connect(host As String, port As Integer, clientId As String, timeoutMs As Integer)
            ' Any SUBACK wakes this wait, whatever its packet identifier. A return code of 0x80
            ' still counts as acknowledged here, though MQTT 3.1.1 uses that code to mark the
            ' subscription as refused.
            If Not Client.ConnectAsync(host, port).Wait(timeoutMs) Then Throw New TimeoutException("MQTT broker not reached")
            Stream = Client.GetStream()
            Dim body As New List(Of Byte)
            AddString(body, "MQTT")
            body.AddRange({4, 2, 0, KeepAliveSeconds}) ' level 4, clean session, keep alive
            AddString(body, clientId)
            Send(&H10, body)
            Dim connack = ReadPacket()
            If connack Is Nothing OrElse connack.Item1 >> 4 <> 2 OrElse connack.Item2(1) <> 0 Then Throw New IOException("MQTT connection refused")
            Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
            reader.Start()
            PingTimer = New Timer(Sub(s) Ping(), Nothing, KeepAliveSeconds * 500, KeepAliveSeconds * 500)
        End Sub

        Public Sub Subscribe(topic As String, timeoutMs As Integer)
            PacketId = CUShort((PacketId Mod 65535) + 1)
            Dim body As New List(Of Byte) From {CByte(PacketId >> 8), CByte(PacketId And &HFF)}
            AddString(body, topic)
            body.Add(0)
            Send(&H82, body)
            If Not Acks.WaitOne(timeoutMs) Then Throw New TimeoutException("MQTT subscription not acknowledged")
        End Sub

        Public Sub Publish(topic As String, payload As Byte())
            Dim body As New List(Of Byte)
            AddString(body, topic)
            body.AddRange(payload)
            Send(&H30, body)
        End Sub

        Public Sub Ping()
            Try
                Send(&HC0, New List(Of Byte))
            Catch ex As Exception
                PingTimer?.Dispose()
            End Try
        End Sub

        Public Sub Disconnect()
            PingTimer?.Dispose()
            Try
                If Client.Connected Then Send(&HE0, New List(Of Byte))
            Catch ex As IOException
            End Try
            Client.Close()
        End Sub

        Private Shared Sub AddString(body As List(Of Byte), text As String)
            Dim bytes = Encoding.UTF8.GetBytes(text)
            body.Add(CByte(bytes.Length >> 8))
            body.Add(CByte(bytes.Length And &HFF))
            body.AddRange(bytes)
        End Sub

        Private Sub Send(header As Byte, body As List(Of Byte))
            Dim packet As New List(Of Byte) From {header}
            Dim remaining = body.Count
            Do
                Dim digit = CByte(remaining Mod 128)
                remaining \= 128
                packet.Add(If(remaining > 0, CByte(digit Or &H80), digit))
            Loop While remaining > 0
            packet.AddRange(body)
            SyncLock WriteLock
                Stream.Write(packet.ToArray(), 0, packet.Count)
            End SyncLock
        End Sub

        ''' <summary>Reads one packet: its first byte and its body; Nothing when the link closed.</summary>
        Private Function ReadPacket() As Tuple(Of Byte, Byte())
            Dim first = Stream.ReadByte()
            If first < 0 Then Return Nothing
            Dim length = 0, multiplier = 1, digit As Integer
            Do
                digit = Stream.ReadByte()
                If digit < 0 Then Return Nothing
                length += (digit And 127) * multiplier
                multiplier *= 128
            Loop While (digit And 128) <> 0
            Dim body(length - 1) As Byte
            Dim read = 0
            While read < length
                Dim n = Stream.Read(body, read, length - read)
                If n = 0 Then Return Nothing
                read += n
            End While
            Return Tuple.Create(CByte(first), body)
        End Function

        Private Sub ReadLoop()
            Try
                Do
                    Dim packet = ReadPacket()
                    If packet Is Nothing Then Exit Do
                    Select Case packet.Item1 >> 4
                        Case 3
                            Dim body = packet.Item2
                            Dim topicLength = body(0) * 256 + body(1)
                            ' A QoS 1 or 2 PUBLISH has its packet identifier skipped, but this
                            ' stub sends back no PUBACK or PUBREC, which MQTT 3.1.1 requires of a
                            ' client receiving such a message.
                            Dim start = 2 + topicLength + If((packet.Item1 And 6) <> 0, 2, 0)
                            Dim payload = body.Skip(start).ToArray()
                            RaiseEvent MessageReceived(Encoding.UTF8.GetString(body, 2, topicLength), payload)
                        Case 9
                            Acks.Set()
                    End Select
                Loop
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            End Try
        End Sub
    End Class
End Namespace
