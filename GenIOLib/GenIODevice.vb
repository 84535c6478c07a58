Imports System.Collections.Concurrent
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices

''' <summary>
''' A GenIO board reached over serial, TCP, the cloud relay or MQTT, with the data that the
''' processes read from it. Frames: 02 ADDR CMD LEN DATA CHK 03.
''' </summary>
Public Class GenIODevice
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The states of a counter-clearing request held in ClearCounters; ClearStatus puts it back to
    ''' None.
    ''' </summary>
    Public Enum DELETE_STATES
        None
        Started
        Done
    End Enum

    Public Enum PROTOCOL_TYPES
        GENIO_PARS
        GENIO_PARSB
    End Enum

    ''' <summary>
    ''' An area code goes as the first DATA byte of every READ and WRITE request, followed by the
    ''' four offset bytes that Address builds.
    ''' </summary>
    Friend Enum AREAS As Byte
        IDENT = 0
        IO = 1
        FORCE = 2
        STATS = 3
        PARS = 4
        FIRMWARE = 5
        SLAVES = 6
    End Enum

    ''' <summary>
    ''' An operation code goes as the first DATA byte of an EXEC frame, followed by its argument
    ''' bytes.
    ''' </summary>
    Friend Enum OPS As Byte
        CLEAR_COUNTERS = 1
        READ_MICRO = 2
        ENTER_PROG = 3
        END_PROG = 4
        STORE_PARS = 5
        SELECT_SLAVE = 6
        CLOSE_BRIDGE = 7
    End Enum

    Private Const CMD_READ As Byte = 1, CMD_WRITE As Byte = 2, CMD_EXEC As Byte = 3
    ''' <summary>The most bytes that one READ or WRITE frame carries.</summary>
    Friend Const MaxChunk As Integer = 244

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property DigitalInputs As New ObservableCollection(Of DigitalInput)
    Public ReadOnly Property DigitalOutputs As New ObservableCollection(Of DigitalOutput)
    Public ReadOnly Property AnalogInputs As New ObservableCollection(Of AnalogInput)
    Public ReadOnly Property AnalogOutputs As New ObservableCollection(Of AnalogOutput)
    Public ReadOnly Property Actions As New ObservableCollection(Of BoardAction)
    Public ReadOnly Property Incidences As New ObservableCollection(Of Incidence)
    Public ReadOnly Property IncidenceGroups As New ObservableCollection(Of IncidenceGroup)
    Public ReadOnly Property Counters As New ObservableCollection(Of Counter)
    Public ReadOnly Property SlaveDevices As New ObservableCollection(Of SlaveDevice)
    Public ReadOnly Property Parameters As New List(Of GenIOParameter)
    Public Property ParametersInfo As String
    Public Property UseDateTime As Boolean
    ''' <summary>Set to Started to have the running status process clear the counters.</summary>
    Public Property ClearCounters As DELETE_STATES

    Private _Identification As String
    ''' <summary>
    ''' Connect sets it from the first 32 bytes of the IDENT area; SetField raises PropertyChanged
    ''' only when the text changes.
    ''' </summary>
    Public Property Identification As String
        Get
            Return _Identification
        End Get
        Set(value As String)
            SetField(_Identification, value)
        End Set
    End Property

    ''' <summary>When the board's counters started.</summary>
    Private _DataTimeStamp As Date
    Public Property DataTimeStamp As Date
        Get
            Return _DataTimeStamp
        End Get
        Set(value As Date)
            SetField(_DataTimeStamp, value)
        End Set
    End Property

    Private _IsConnected As Boolean
    ''' <summary>
    ''' Only Connect, Close and ClearStatus change it, because the setter is private.
    ''' </summary>
    Public Property IsConnected As Boolean
        Get
            Return _IsConnected
        End Get
        Private Set(value As Boolean)
            SetField(_IsConnected, value)
        End Set
    End Property

    Private Enum LINKS
        None
        Tcp
        Serial
        Mqtt
    End Enum

    ''' <summary>
    ''' Open uses this to choose which of the fields below it reads; the three Set methods choose
    ''' it, and while it is None, Open throws.
    ''' </summary>
    Private Link As LINKS
    Private Host As String
    Private Port As Integer
    Private ClientId As String
    Private ComName As String
    Private BaudRate As Integer
    Private Tcp As TcpClient
    Private Serial As SerialPort
    Private Mqtt As MqttClient.MqttClient
    ''' <summary>
    ''' The TCP or serial stream; for MQTT it stays Nothing and answer bytes arrive through
    ''' MqttBytes instead.
    ''' </summary>
    Private LinkStream As Stream
    ''' <summary>
    ''' The MessageReceived handler adds every payload byte in order and ReceiveByte takes them one
    ''' at a time, so a frame split over several messages is still read whole.
    ''' </summary>
    Private MqttBytes As BlockingCollection(Of Byte)
    ''' <summary>
    ''' The end of the last exchange; Transact waits until GapPacketTime has passed since then.
    ''' MinValue makes the first frame go at once.
    ''' </summary>
    Private LastFrame As Date = Date.MinValue
    ''' <summary>Collections change on the thread that made the device, so the windows' bindings follow them.</summary>
    Private ReadOnly Ui As SynchronizationContext = SynchronizationContext.Current

    ''' <summary>
    ''' Uses the default equality comparer, so an equal value raises no event; prop receives the
    ''' name of the calling property.
    ''' </summary>
    Private Sub SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional prop As String = Nothing)
        If EqualityComparer(Of T).Default.Equals(field, value) Then Return
        field = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    Friend Sub OnUi(action As Action)
        ' Send blocks until the action has run on the captured context, so the caller sees the
        ' collection updated when OnUi returns; with no context, the action runs on the caller's
        ' thread.
        If Ui Is Nothing Then action() Else Ui.Send(Sub(s) action(), Nothing)
    End Sub

    ''' <summary>TCP to ip:port; with a client id, the cloud relay, which takes the id and a line feed first.</summary>
    Public Sub SetIpAndPort(ip As String, tcpPort As Integer, cloudClientId As String)
        ' This only records the link; nothing is opened until Connect. A Nothing cloudClientId
        ' means plain TCP.
        Link = LINKS.Tcp
        Host = ip
        Port = tcpPort
        ClientId = cloudClientId
    End Sub

    Public Sub SetMqttIpAndPort(broker As String, brokerPort As Integer)
        Link = LINKS.Mqtt
        Host = broker
        Port = brokerPort
    End Sub

    Public Sub SetCommAndBauds(com As String, bauds As Integer)
        Link = LINKS.Serial
        ComName = com
        BaudRate = bauds
    End Sub

    Private Function Describe() As String
        ' Gives "COM3 at 9600" for serial, otherwise the link name with host:port, as in "Tcp
        ' host:port".
        Return If(Link = LINKS.Serial, $"{ComName} at {BaudRate}", $"{Link} {Host}:{Port}")
    End Function

    ''' <summary>Opens the link and reads the board's identification; False, logged, when either fails.</summary>
    Public Function Connect() As Boolean
        Try
            Open()
            ' The identification travels through the same framed protocol, so a board that does
            ' not answer fails the connection here, not later.
            Identification = ParametersEvaluator.GetText(Read(AREAS.IDENT, 0, 32).ToList(), 0, 32)
            IsConnected = True
            Log.Info($"Connected to {Describe()}: {Identification}")
            Return True
        Catch ex As Exception
            Log.Error($"No connection to {Describe()}: {ex.GetBaseException().Message}")
            ' Releases whatever Open managed to create, so a failed attempt holds no port or
            ' socket.
            CloseLink()
            Return False
        End Try
    End Function

    Private Sub Open()
        ' Any earlier link is dropped first, so a second Connect does not leave a port open.
        CloseLink()
        Select Case Link
            Case LINKS.Tcp
                Tcp = New TcpClient()
                ' Wait returns False when TimeOut ms pass; a refused connection throws instead,
                ' and Connect logs its base message.
                If Not Tcp.ConnectAsync(Host, Port).Wait(TimeOut) Then Throw New TimeoutException("no answer")
                LinkStream = Tcp.GetStream()
                ' The cloud relay takes the client id and a line feed before any frame.
                If ClientId IsNot Nothing Then
                    Dim id = Encoding.ASCII.GetBytes(ClientId & vbLf)
                    LinkStream.Write(id, 0, id.Length)
                End If
            Case LINKS.Serial
                Serial = New SerialPort(ComName, BaudRate)
                Serial.Open()
                LinkStream = Serial.BaseStream
            Case LINKS.Mqtt
                ' The queue is new on each Open, so bytes left from an earlier session are not
                ' read as answers.
                MqttBytes = New BlockingCollection(Of Byte)
                Mqtt = New MqttClient.MqttClient()
                AddHandler Mqtt.MessageReceived, Sub(topic, payload)
                                                     For Each b In payload
                                                         MqttBytes.Add(b)
                                                     Next
                                                 End Sub
                ' The client id is "GenIO-" and 8 hex characters of a new Guid, so two running
                ' copies present different ids to the broker.
                Mqtt.Connect(Host, Port, "GenIO-" & Guid.NewGuid().ToString("N").Substring(0, 8), TimeOut)
                ' Answers come on genio/ADDR/response and Transact publishes requests to
                ' genio/ADDR/request, where ADDR is ProtocolAddress.
                Mqtt.Subscribe($"genio/{ProtocolAddress}/response", TimeOut)
            Case Else
                Throw New InvalidOperationException("no link is set")
        End Select
    End Sub

    Private Sub CloseLink()
        ' Each client is closed if present and then dropped; with LinkStream and Mqtt both
        ' Nothing, Transact reports the link as closed.
        Mqtt?.Disconnect()
        Serial?.Close()
        Tcp?.Close()
        Mqtt = Nothing
        Serial = Nothing
        Tcp = Nothing
        LinkStream = Nothing
    End Sub

    Public Sub Close()
        ' The lock is the same one Transact holds, so the link is not torn down in the middle of
        ' an exchange.
        SyncLock Me
            CloseLink()
        End SyncLock
        IsConnected = False
    End Sub

    ''' <summary>Forgets the state of the last run: the link is down and no clearing of counters is pending.</summary>
    Public Sub ClearStatus()
        ClearCounters = DELETE_STATES.None
        IsConnected = False
    End Sub

    Private Shared Function Checksum(frame As IEnumerable(Of Byte)) As Byte
        ' The checksum is the low byte of the sum of ADDR, CMD, LEN and DATA. Reading 16 bytes of
        ' PARS at offset 0 from address 1 sums 01+01+06+04+00+00+00+00+10 to &H1C, giving the
        ' frame 02 01 01 06 04 00 00 00 00 10 1C 03.
        Return CByte(frame.Sum(Function(b) CInt(b)) And &HFF)
    End Function

    ''' <summary>Sends one frame and returns the DATA of the board's answer; throws on a refusal, a bad frame or a timeout.</summary>
    Private Function Transact(cmd As Byte, data As Byte()) As Byte()
        ' The whole request and answer happen under the lock, so callers on other threads cannot
        ' interleave frames.
        SyncLock Me
            If LinkStream Is Nothing AndAlso Mqtt Is Nothing Then Throw New IOException("the link is closed")
            ' With a GapPacketTime of 20 and 5 ms since the last frame, it sleeps 15 ms.
            Dim wait = GapPacketTime - (Date.Now - LastFrame).TotalMilliseconds
            If wait > 0 Then Thread.Sleep(CInt(wait))
            ' LEN is one byte, so CByte throws OverflowException when DATA is longer than 255
            ' bytes.
            Dim body As New List(Of Byte) From {ProtocolAddress, cmd, CByte(data.Length)}
            body.AddRange(data)
            Dim frame As New List(Of Byte) From {2}
            frame.AddRange(body)
            frame.Add(Checksum(body))
            frame.Add(3)
            If Mqtt IsNot Nothing Then
                Mqtt.Publish($"genio/{ProtocolAddress}/request", frame.ToArray())
            Else
                LinkStream.Write(frame.ToArray(), 0, frame.Count)
            End If
            ' A single deadline covers the whole answer, including any frames that are skipped.
            Dim deadline = Date.Now.AddMilliseconds(TimeOut)
            Try
                Do
                    Dim answer = ReceiveFrame(deadline)
                    ' Frames from another address are ignored, and the wait goes on for this
                    ' board's answer until the deadline.
                    If answer(0) <> ProtocolAddress Then Continue Do
                    ' A refusal carries its error code as the first DATA byte, which sits after
                    ' ADDR, CMD and LEN.
                    If answer(1) = (cmd Or &H80) Then Throw New BoardRefusedException(answer(3))
                    If answer(1) <> cmd Then Throw New IOException($"unexpected answer {answer(1)} to command {cmd}")
                    ' Drops ADDR, CMD and LEN, so callers get only DATA.
                    Return answer.Skip(3).ToArray()
                Loop
            Finally
                ' The time is stamped even after a timeout or a refusal, so the next frame still
                ' waits out the gap.
                LastFrame = Date.Now
            End Try
        End SyncLock
    End Function

    ''' <summary>Reads one frame and returns ADDR, CMD, LEN and DATA once its checksum holds.</summary>
    Private Function ReceiveFrame(deadline As Date) As Byte()
        ' Bytes before the 02 start marker are thrown away, and each one counts against the
        ' deadline.
        Do
        Loop Until ReceiveByte(deadline) = 2
        Dim body As New List(Of Byte)
        For i = 1 To 3
            body.Add(ReceiveByte(deadline))
        Next
        ' body(2) is LEN; a LEN of 0 reads no data bytes.
        For i = 1 To body(2)
            body.Add(ReceiveByte(deadline))
        Next
        Dim chk = ReceiveByte(deadline)
        ' Both trailing bytes are read before either is checked, so a bad frame is consumed whole.
        If ReceiveByte(deadline) <> 3 OrElse chk <> Checksum(body) Then Throw New IOException("corrupted answer: bad checksum")
        Return body.ToArray()
    End Function

    Private Function ReceiveByte(deadline As Date) As Byte
        ' The timeout is at least 1 ms, so ReadTimeout and TryTake always get a positive wait.
        Dim remaining = CInt(Math.Max(1, (deadline - Date.Now).TotalMilliseconds))
        If deadline < Date.Now Then Throw New TimeoutException("the board did not answer")
        Dim value As Integer
        If Mqtt IsNot Nothing Then
            Dim b As Byte
            If Not MqttBytes.TryTake(b, remaining) Then Throw New TimeoutException("the board did not answer")
            Return b
        End If
        Try
            LinkStream.ReadTimeout = remaining
            value = LinkStream.ReadByte()
        Catch ex As IOException When Date.Now >= deadline
            Throw New TimeoutException("the board did not answer")
        End Try
        ' ReadByte returns -1 when the other end has closed the stream.
        If value < 0 Then Throw New IOException("the link was closed")
        Return CByte(value)
    End Function

    Private Shared Function Address(area As AREAS, offset As Integer) As List(Of Byte)
        Dim data As New List(Of Byte) From {area}
        ' BitConverter uses the machine's byte order, so on a little-endian machine offset 1
        ' becomes 01 00 00 00.
        data.AddRange(BitConverter.GetBytes(CUInt(offset)))
        Return data
    End Function

    ''' <summary>Reads count bytes of an area, in frames of at most chunk bytes.</summary>
    Friend Function Read(area As AREAS, offset As Integer, count As Integer, Optional chunk As Integer = MaxChunk) As Byte()
        Dim result As New List(Of Byte)
        While result.Count < count
            ' A count of 600 with a chunk of 244 sends frames of 244, 244 and 112 bytes, at
            ' offsets +0, +244 and +488.
            Dim n = Math.Min(chunk, count - result.Count)
            Dim request = Address(area, offset + result.Count)
            ' A READ request is the area, four offset bytes, then the number of bytes wanted.
            request.Add(CByte(n))
            Dim answer = Transact(CMD_READ, request.ToArray())
            ' Any answer whose length differs from the number asked for ends the whole read.
            If answer.Length <> n Then Throw New IOException($"short answer: {answer.Length} of {n} bytes")
            result.AddRange(answer)
        End While
        Return result.ToArray()
    End Function

    Friend Sub Write(area As AREAS, offset As Integer, bytes As IList(Of Byte), Optional chunk As Integer = MaxChunk)
        ' A WRITE request is the area, four offset bytes, then up to chunk data bytes, with no
        ' count byte. An empty list sends nothing.
        For start = 0 To bytes.Count - 1 Step chunk
            Dim request = Address(area, offset + start)
            request.AddRange(bytes.Skip(start).Take(chunk))
            Transact(CMD_WRITE, request.ToArray())
        Next
    End Sub

    Friend Function Exec(op As OPS, ParamArray args As Byte()) As Byte()
        ' A SELECT_SLAVE with argument 2, for example, sends DATA 06 02.
        Dim request As New List(Of Byte) From {op}
        request.AddRange(args)
        Return Transact(CMD_EXEC, request.ToArray())
    End Function
End Class
