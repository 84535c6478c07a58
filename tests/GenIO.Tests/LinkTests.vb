Imports System.Net
Imports System.Net.Sockets

''' <summary>The link to the board, as Start, the cloud window and the tools open it.</summary>
Public Class LinkTests
    <Fact>
    Public Sub ConnectOverTcpReadsIdentification()
        ' tb.Device() links over plain TCP to the board's loopback port with no client id, so
        ' Connect exchanges frames with the board's protocol answer directly.
        Using tb As New TestBoard
            Dim dev = tb.Device()
            Assert.True(dev.Connect())
            Assert.True(dev.IsConnected)
            ' The board answers with this identification; TestBoard sets
            ' Connections.ProtocolAddress to 1 before the board starts.
            Assert.Equal("GenIOBoard stand-in, address 1", dev.Identification)
            dev.Close()
            ' Close ends the link, so IsConnected turns false without any further exchange.
            Assert.False(dev.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub CloudLinkTakesOnlyTheRightClientId()
        Using tb As New TestBoard(Sub(b) b.CloudClientId = "AB123")
            Dim dev As New GenIODevice
            ' The cloud setting is process-wide state, which is why it is switched off again at
            ' the end and why TestBoard's assembly attribute turns off parallel tests.
            Globals.SetCloudParameters(True)
            ' The third argument is the client id that the board compares with its CloudClientId.
            dev.SetIpAndPort("127.0.0.1", tb.Board.CloudPort, "AB123")
            Assert.True(dev.Connect())
            dev.Close()
            dev.SetIpAndPort("127.0.0.1", tb.Board.CloudPort, "ZZ999")
            ' After Close, the same device connects again with a client id the board does not
            ' accept, and the board refuses the link.
            Assert.False(dev.Connect())
            Globals.SetCloudParameters(False)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectOverMqtt()
        ' FreePort releases its probe listener before returning, so the board can bind the same
        ' port for its broker.
        Dim port = TestBoard.FreePort()
        Using tb As New TestBoard(mqttPort:=port)
            Dim dev As New GenIODevice
            dev.SetMqttIpAndPort("127.0.0.1", port)
            Assert.True(dev.Connect())
            Assert.StartsWith("GenIOBoard", dev.Identification)
            dev.Close()
        End Using
    End Sub

    <Fact>
    Public Sub BoardOfAnotherAddressIsIgnoredUntilTheTimeout()
        ' The board's address is 7, but the library expects address 1 (set in TestBoard), so its
        ' answers never match.
        Using tb As New TestBoard(Sub(b) b.Address = 7)
            Dim dev = tb.Device()
            Dim started = Date.Now
            Assert.False(dev.Connect())
            ' A refused connection still waits out the library's timeout, which is at least 250
            ' ms.
            Assert.True((Date.Now - started).TotalMilliseconds >= 250)
        End Using
    End Sub

    ''' <summary>A peer that answers every frame with a wrong checksum.</summary>
    <Fact>
    Public Sub CorruptedAnswerIsRefused()
        Using tb As New TestBoard
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim peer As New Thread(Sub()
                                    Using client = listener.AcceptTcpClient()
                                        Dim stream = client.GetStream()
                                        Dim buffer(63) As Byte
                                        stream.ReadAtLeast(buffer, 6)
                                        ' The frame length is byte 3 plus six; for example, a byte
                                        ' 3 of 6 gives the 12-byte frame that StatusProcessTests
                                        ' sends.
                                        Dim answer = tb.Board.Handle(buffer.Take(buffer(3) + 6).ToArray())
                                        ' The board's real answer is corrupted by flipping every
                                        ' bit of the next-to-last byte. The rest of the frame
                                        ' stays valid.
                                        answer(answer.Length - 2) = CByte(answer(answer.Length - 2) Xor &HFF)
                                        stream.Write(answer, 0, answer.Length)
                                        ' The peer keeps the socket open after answering, so a
                                        ' refusal cannot come from the connection closing.
                                        Thread.Sleep(200)
                                    End Using
                                End Sub)
            peer.Start()
            Dim dev As New GenIODevice
            ' The device is pointed at this peer, not at the board. Nothing as the client id gives
            ' a plain TCP link.
            dev.SetIpAndPort("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, Nothing)
            Dim started = Date.Now
            Assert.False(dev.Connect())
            Assert.True((Date.Now - started).TotalMilliseconds < 250, "the checksum, not the timeout, ends the wait")
            peer.Join()
            listener.Stop()
        End Using
    End Sub
End Class
