' Stand-in for a GenIO input/output board: it keeps the board's areas in memory, does the
' board's work on them (inputs change over time, outputs follow inputs unless forced, counters
' count input changes) and answers the wire protocol over TCP, as cloud relay and over MQTT.
Imports System.Buffers
Imports System.Collections.Concurrent
Imports MQTTnet
Imports MQTTnet.Server

Public Class Board
    Private Const NameLength As Integer = 16
    Private Const MaxIncidences As Integer = 10
    Private Const ERR_PROG_ID As Byte = 1, ERR_IMAGE As Byte = 2, ERR_NOT_PROGRAMMING As Byte = 3
    Private Const ERR_NO_SLAVE As Byte = 4, ERR_AREA As Byte = 5, ERR_UNKNOWN As Byte = 6

    Public Property Address As Byte = 1
    Public Property ProgId As String = "GENIO001"
    Public Property Micro As Byte = 1
    Public Property UseDateTime As Boolean
    Public Property Slaves As New List(Of String)
    Public Property CloudClientId As String
    ''' <summary>Texts that arrived on the tester topic of the hosted broker.</summary>
    Public ReadOnly Property TesterLines As New ConcurrentQueue(Of String)

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property CloudPort As Integer
    Public ReadOnly Property Firmware As New List(Of Byte)
    Public ReadOnly Property StoredParameters As Byte() = New Byte(4095) {}
    Public ReadOnly Property SelectedSlave As Integer = -1

    Private ReadOnly DI As Byte() = New Byte(7) {}
    Private ReadOnly DOut As Byte() = New Byte(7) {}
    Private ReadOnly AI As UShort() = New UShort(3) {}
    Private ReadOnly AOut As UShort() = New UShort(3) {}
    Private ReadOnly Act As Byte() = New Byte(3) {}
    Private ReadOnly Force As Byte() = New Byte(DOut.Length * 2 + AOut.Length * 2 - 1) {}
    Private ReadOnly Pars As Byte() = New Byte(4095) {}
    Private ReadOnly Groups As UInteger() = New UInteger(3) {}
    Private ReadOnly PartialCounts As UInteger() = New UInteger(DI.Length - 1) {}
    Private ReadOnly TotalCounts As UInteger() = New UInteger(DI.Length - 1) {}
    Private ReadOnly Incidences As New List(Of Byte())
    Private CountersStart As Date = Date.Now
    Private Programming As Boolean
    Private WrittenCount As UInteger
    Private WrittenSum As UInteger
    Private Ticks As Integer

    Private ReadOnly Listeners As New List(Of TcpListener)
    Private ReadOnly Clients As New List(Of TcpClient)
    Private Clock As Timer
    Private Mqtt As MqttServer

    Public Sub New()
        For i = 0 To DI.Length - 1
            DI(i) = 1 ' OFF
        Next
        Tick()
    End Sub

    ''' <summary>Answers on 127.0.0.1:port (0 takes a free port); with a cloud client id, also as cloud relay on cloudPort.</summary>
    Public Sub Start(tcpPort As Integer, Optional relayPort As Integer = 13000, Optional mqttPort As Integer = 0)
        _Port = Listen(tcpPort, Nothing)
        If CloudClientId IsNot Nothing Then _CloudPort = Listen(relayPort, CloudClientId)
        If mqttPort > 0 Then StartMqtt(mqttPort)
        Clock = New Timer(Sub(s) Tick(), Nothing, 50, 50)
    End Sub

    ''' <summary>Goes away: closes the listeners, every open link and the broker.</summary>
    Public Sub [Stop]()
        Clock?.Dispose()
        SyncLock Listeners
            Listeners.ForEach(Sub(l) l.Stop())
            Clients.ForEach(Sub(c) c.Close())
        End SyncLock
        Mqtt?.StopAsync(New MqttServerStopOptions()).Wait()
    End Sub

    Private Function Listen(tcpPort As Integer, clientId As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, tcpPort)
        listener.Start()
        SyncLock Listeners
            Listeners.Add(listener)
        End SyncLock
        Dim accept As New Thread(Sub()
                                     Try
                                         Do
                                             Dim client = listener.AcceptTcpClient()
                                             SyncLock Listeners
                                                 Clients.Add(client)
                                             End SyncLock
                                             Dim worker As New Thread(Sub() Serve(client, clientId)) With {.IsBackground = True}
                                             worker.Start()
                                         Loop
                                     Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is InvalidOperationException
                                     End Try
                                 End Sub) With {.IsBackground = True}
        accept.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(client As TcpClient, clientId As String)
        Using client
            Try
                Dim stream = client.GetStream()
                If clientId IsNot Nothing Then
                    Dim id As New StringBuilder()
                    Do
                        Dim c = stream.ReadByte()
                        If c < 0 OrElse c = 10 Then Exit Do
                        id.Append(ChrW(c))
                    Loop
                    If id.ToString() <> clientId Then
                        Console.WriteLine($"Cloud link with id '{id}' closed")
                        Return
                    End If
                End If
                Do
                    Dim frame = ReadFrame(stream)
                    If frame Is Nothing Then Exit Do
                    Dim answer = Handle(frame)
                    If answer IsNot Nothing Then stream.Write(answer, 0, answer.Length)
                Loop
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            End Try
        End Using
    End Sub

    ''' <summary>Reads the bytes of one frame, from 02 to 03; Nothing when the link closed.</summary>
    Private Shared Function ReadFrame(stream As Stream) As Byte()
        Dim b As Integer
        Do
            b = stream.ReadByte()
            If b < 0 Then Return Nothing
        Loop Until b = 2
        Dim frame As New List(Of Byte) From {2}
        For i = 1 To 3
            b = stream.ReadByte()
            If b < 0 Then Return Nothing
            frame.Add(CByte(b))
        Next
        For i = 1 To frame(3) + 2
            b = stream.ReadByte()
            If b < 0 Then Return Nothing
            frame.Add(CByte(b))
        Next
        Return frame.ToArray()
    End Function

    Private Sub StartMqtt(mqttPort As Integer)
        Dim options = New MqttServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointBoundIPAddress(IPAddress.Loopback).WithDefaultEndpointPort(mqttPort).Build()
        Mqtt = New MqttServerFactory().CreateMqttServer(options)
        AddHandler Mqtt.InterceptingPublishAsync, AddressOf OnPublish
        Mqtt.StartAsync().Wait()
    End Sub

    Private Async Function OnPublish(e As InterceptingPublishEventArgs) As Task
        Dim payload = e.ApplicationMessage.Payload.ToArray()
        If e.ApplicationMessage.Topic = "genio/tester" Then
            Dim line = Encoding.UTF8.GetString(payload)
            TesterLines.Enqueue(line)
            Console.WriteLine($"tester: {line}")
        ElseIf e.ApplicationMessage.Topic = $"genio/{Address}/request" Then
            Dim answer = Handle(payload)
            If answer Is Nothing Then Return
            Dim message = New MqttApplicationMessageBuilder().WithTopic($"genio/{Address}/response").WithPayload(answer).Build()
            Await Mqtt.InjectApplicationMessage(New InjectedMqttApplicationMessage(message) With {.SenderClientId = "GenIOBoard"})
        End If
    End Function

    Private Shared Function Checksum(bytes As IEnumerable(Of Byte)) As Byte
        Return CByte(bytes.Sum(Function(b) CInt(b)) And &HFF)
    End Function

    ''' <summary>The answer frame to a request frame; Nothing for a broken frame or another address.</summary>
    Public Function Handle(frame As Byte()) As Byte()
        If frame.Length < 6 OrElse frame(0) <> 2 OrElse frame.Length <> frame(3) + 6 OrElse frame(frame.Length - 1) <> 3 Then Return Nothing
        If Checksum(frame.Skip(1).Take(frame.Length - 3)) <> frame(frame.Length - 2) OrElse frame(1) <> Address Then Return Nothing
        Dim cmd = frame(2)
        Dim data = frame.Skip(4).Take(frame(3)).ToArray()
        Dim answer As Byte()
        Try
            SyncLock Me
                Select Case cmd
                    Case 1 : answer = Read(data(0), BitConverter.ToInt32(data, 1), data(5))
                    Case 2 : answer = Write(data(0), BitConverter.ToInt32(data, 1), data.Skip(5).ToArray())
                    Case 3 : answer = Exec(data(0), data.Skip(1).ToArray())
                    Case Else : Throw New BoardError(ERR_UNKNOWN)
                End Select
            End SyncLock
        Catch ex As BoardError
            cmd = CByte(cmd Or &H80)
            answer = {ex.Code}
        End Try
        Dim body As New List(Of Byte) From {Address, cmd, CByte(answer.Length)}
        body.AddRange(answer)
        Dim result As New List(Of Byte) From {2}
        result.AddRange(body)
        result.Add(Checksum(body))
        result.Add(3)
        Return result.ToArray()
    End Function

    Private Class BoardError
        Inherits Exception
        Public ReadOnly Code As Byte
        Public Sub New(errorCode As Byte)
            Code = errorCode
        End Sub
    End Class

    Private Function Area(number As Byte) As Byte()
        Dim bytes As New List(Of Byte)
        Select Case number
            Case 0
                bytes.AddRange(Encoding.ASCII.GetBytes($"GenIOBoard stand-in, address {Address}".PadRight(32, ChrW(0))))
            Case 1
                bytes.AddRange({CByte(DI.Length), CByte(DOut.Length), CByte(AI.Length), CByte(AOut.Length), CByte(Act.Length)})
                bytes.AddRange(DI)
                bytes.AddRange(DOut)
                bytes.AddRange(AI.Concat(AOut).SelectMany(Function(v) BitConverter.GetBytes(v)))
                bytes.AddRange(Act)
            Case 2
                bytes.AddRange(Force)
            Case 3
                bytes.Add(If(UseDateTime, 1, 0))
                bytes.AddRange(BitConverter.GetBytes(CUInt(CountersStart.ToString("yyyyMMdd"))))
                bytes.AddRange(BitConverter.GetBytes(CUInt(CountersStart.ToString("HHmmss"))))
                bytes.AddRange({CByte(Incidences.Count), CByte(Groups.Length), CByte(PartialCounts.Length)})
                Incidences.ForEach(Sub(inc) bytes.AddRange(inc))
                bytes.AddRange(Groups.SelectMany(Function(v) BitConverter.GetBytes(v)))
                For i = 0 To PartialCounts.Length - 1
                    bytes.AddRange(BitConverter.GetBytes(PartialCounts(i)))
                    bytes.AddRange(BitConverter.GetBytes(TotalCounts(i)))
                Next
            Case 4
                bytes.AddRange(Pars)
            Case 5
                bytes.AddRange(Firmware)
            Case 6
                bytes.Add(CByte(Slaves.Count))
                Slaves.ForEach(Sub(s) bytes.AddRange(Encoding.ASCII.GetBytes(s.PadRight(NameLength, ChrW(0)).Substring(0, NameLength))))
            Case Else
                Throw New BoardError(ERR_AREA)
        End Select
        Return bytes.ToArray()
    End Function

    Private Function Read(number As Byte, offset As Integer, count As Integer) As Byte()
        Dim bytes = Area(number)
        If offset < 0 OrElse count > 250 OrElse offset + count > bytes.Length Then Throw New BoardError(ERR_AREA)
        Return bytes.Skip(offset).Take(count).ToArray()
    End Function

    Private Function Write(number As Byte, offset As Integer, bytes As Byte()) As Byte()
        Select Case number
            Case 2, 4
                Dim target = If(number = 2, Force, Pars)
                If offset < 0 OrElse offset + bytes.Length > target.Length Then Throw New BoardError(ERR_AREA)
                bytes.CopyTo(target, offset)
                UpdateOutputs()
            Case 5
                If Not Programming Then Throw New BoardError(ERR_NOT_PROGRAMMING)
                While Firmware.Count < offset + bytes.Length
                    Firmware.Add(&HFF)
                End While
                For i = 0 To bytes.Length - 1
                    Firmware(offset + i) = bytes(i)
                Next
                WrittenCount += CUInt(bytes.Length)
                WrittenSum = CUInt((WrittenSum + bytes.Sum(Function(b) CLng(b))) And UInteger.MaxValue)
            Case Else
                Throw New BoardError(ERR_AREA)
        End Select
        Return {}
    End Function

    Private Function Exec(op As Byte, args As Byte()) As Byte()
        Select Case op
            Case 1 ' clear counters
                Array.Clear(PartialCounts, 0, PartialCounts.Length)
                Array.Clear(Groups, 0, Groups.Length)
                Incidences.Clear()
                CountersStart = Date.Now
            Case 2 ' read micro
                Return {Micro}
            Case 3 ' enter programming mode
                If args.Length > 0 AndAlso Encoding.ASCII.GetString(args) <> ProgId Then Throw New BoardError(ERR_PROG_ID)
                Programming = True
                WrittenCount = 0
                WrittenSum = 0
            Case 4 ' end programming
                If Not Programming Then Throw New BoardError(ERR_NOT_PROGRAMMING)
                If BitConverter.ToUInt32(args, 0) <> WrittenCount OrElse BitConverter.ToUInt32(args, 4) <> WrittenSum Then Throw New BoardError(ERR_IMAGE)
                Programming = False
                Return Encoding.ASCII.GetBytes($"Firmware of {WrittenCount} bytes stored, the board restarts")
            Case 5 ' store parameters
                Pars.CopyTo(StoredParameters, 0)
            Case 6 ' select slave
                If args(0) >= Slaves.Count Then Throw New BoardError(ERR_NO_SLAVE)
                _SelectedSlave = args(0)
            Case 7 ' close bridge
                _SelectedSlave = -1
            Case Else
                Throw New BoardError(ERR_UNKNOWN)
        End Select
        Return {}
    End Function

    ''' <summary>The board's work each tick: inputs change, counters count the changes, outputs follow.</summary>
    Private Sub Tick()
        SyncLock Me
            Ticks += 1
            ' Digital input i flips between OFF (1) and ON (2) every i+2 ticks, so with the 50 ms
            ' clock input 0 changes every 100 ms and input 7 every 450 ms, and each flip is
            ' counted and recorded as an incidence; a real input/output board instead takes its
            ' inputs from the signals wired to it.
            For i = 0 To DI.Length - 1
                If Ticks Mod (i + 2) = 0 Then
                    DI(i) = If(DI(i) = 2, CByte(1), CByte(2)) ' OFF / ON
                    PartialCounts(i) += 1UI
                    TotalCounts(i) += 1UI
                    Dim group = i Mod Groups.Length
                    Groups(group) += 1UI
                    Dim record As New List(Of Byte) From {CByte(group)}
                    If UseDateTime Then
                        record.AddRange(BitConverter.GetBytes(CUInt(Date.Now.ToString("yyyyMMdd"))))
                        record.AddRange(BitConverter.GetBytes(CUInt(Date.Now.ToString("HHmmss"))))
                    Else
                        record.AddRange(BitConverter.GetBytes(TotalCounts(i)))
                        record.AddRange(BitConverter.GetBytes(CUInt(DI(i))))
                    End If
                    Incidences.Add(record.ToArray())
                    If Incidences.Count > MaxIncidences Then Incidences.RemoveAt(0)
                End If
            Next
            ' Analog inputs and activity bytes are computed from the tick count alone, e.g. AI(1)
            ' at tick 300 is 300*2*7 Mod 4096 = 4200 Mod 4096 = 104; they do not come from
            ' measured signals as on a real board.
            For i = 0 To AI.Length - 1
                AI(i) = CUShort(Ticks * (i + 1) * 7 Mod 4096)
            Next
            For i = 0 To Act.Length - 1
                Act(i) = CByte(Ticks \ (i + 5) Mod 3)
            Next
            UpdateOutputs()
        End SyncLock
    End Sub

    ''' <summary>A forced output holds its forced value; the others follow their input.</summary>
    Private Sub UpdateOutputs()
        For i = 0 To DOut.Length - 1
            DOut(i) = If(Force(i) = 1, Force(DOut.Length + i), If(DI(i) = 2, CByte(1), CByte(0)))
        Next
        For i = 0 To AOut.Length - 1
            Dim forced = BitConverter.ToUInt16(Force, DOut.Length * 2 + i * 2)
            AOut(i) = If(forced <> 0, forced, AI(i))
        Next
    End Sub
End Class
