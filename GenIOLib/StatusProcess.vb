''' <summary>
''' Reads the board's inputs and outputs each cycle, forces outputs in OpenLoop and AutomaticTest
''' and releases them when such a run ends, reads the counters while statistics are on, and logs
''' each cycle's values.
''' </summary>
Public Class StatusProcess
    Inherits GenIOProcess

    Public Enum STATUS_MODE
        ClosedLoop
        OpenLoop
        AutomaticTest
    End Enum

    Public Property Mode As STATUS_MODE
    Public Property StatisticsEnabled As Boolean

    ''' <summary>
    ''' Index of the one output set on during AutomaticTest. Work resets it and AutotestAdvance
    ''' moves it on.
    ''' </summary>
    Private AutotestOutput As Integer
    ''' <summary>
    ''' Shared by the worker loop and Enable/DisableDataLogging, so every access to it is under
    ''' SyncLock Me.
    ''' </summary>
    Private DataLog As StreamWriter
    ''' <summary>
    ''' Whether the current log file already has its header. It is reset for each new file.
    ''' </summary>
    Private DataLogHeader As Boolean
    ''' <summary>
    ''' Stays Nothing when the tester is off or its broker could not be reached, and then LogCycle
    ''' publishes nothing.
    ''' </summary>
    Private TesterClient As MqttClient.MqttClient

    Public Sub New(device As GenIODevice)
        MyBase.New(device)
    End Sub

    ''' <summary>In AutomaticTest, moves the forced output on to the next one.</summary>
    Public Sub AutotestAdvance()
        AutotestOutput += 1
    End Sub

    Public Sub EnableDataLogging(file As String)
        SyncLock Me
            ' Closes any earlier log first. False overwrites an existing file, and AutoFlush puts
            ' each line on disk as soon as it is written.
            DataLog?.Close()
            DataLog = New StreamWriter(file, False) With {.AutoFlush = True}
            DataLogHeader = False
        End SyncLock
    End Sub

    Public Sub DisableDataLogging()
        SyncLock Me
            DataLog?.Close()
            DataLog = Nothing
        End SyncLock
    End Sub

    Public Overrides Sub Close()
        MyBase.Close()
        DisableDataLogging()
    End Sub

    Protected Overrides Sub Work()
        AutotestOutput = 0
        If Tester.IsEnabled Then
            Try
                TesterClient = New MqttClient.MqttClient()
                ' The client id ends in eight hex digits of a new GUID so that instances differ on
                ' the broker. A failure is logged and the run goes on without publishing.
                TesterClient.Connect(Tester.Broker, Tester.Port, "GenIO-tester-" & Guid.NewGuid().ToString("N").Substring(0, 8), TimeOut)
            Catch ex As Exception
                Log.Error($"Tester broker {Tester.Broker}:{Tester.Port}: {ex.Message}")
                TesterClient = Nothing
            End Try
        End If
        Try
            Do Until StopRequested
                ReadIO()
                If Mode = STATUS_MODE.OpenLoop Then
                    ' Sends each output's own Forced flag and ForcedValue every cycle, so a change
                    ' made during the run applies on the next cycle.
                    WriteForce(Dev.DigitalOutputs.Select(Function(o) o.Forced), Dev.DigitalOutputs.Select(Function(o) o.ForcedValue))
                ElseIf Mode = STATUS_MODE.AutomaticTest Then
                    ' The test ends once AutotestAdvance has moved past the last output. Exit Do
                    ' still reaches the release write after the loop.
                    If AutotestOutput >= Dev.DigitalOutputs.Count Then
                        Log.Info("Automatic test finished")
                        Exit Do
                    End If
                    ' Forces every output with only the one at AutotestOutput on. With four
                    ' outputs and AutotestOutput = 1, the flags are 1,1,1,1 and the values are
                    ' 0,1,0,0.
                    WriteForce(Dev.DigitalOutputs.Select(Function(o) True), Dev.DigitalOutputs.Select(Function(o, i) i = AutotestOutput))
                End If
                If StatisticsEnabled Then ReadStatistics()
                ' The board clears its counters once, and the state moves to Done so the next
                ' cycle does not repeat the clear.
                If Dev.ClearCounters = GenIODevice.DELETE_STATES.Started Then
                    Dev.Exec(GenIODevice.OPS.CLEAR_COUNTERS)
                    Dev.ClearCounters = GenIODevice.DELETE_STATES.Done
                    Log.Info("Counters cleared")
                End If
                LogCycle()
                Thread.Sleep(GapPacketTime)
            Loop
            ' A forcing run, stopped or at its end, releases its forces: the outputs follow their inputs again.
            If Mode <> STATUS_MODE.ClosedLoop Then Dev.Write(GenIODevice.AREAS.FORCE, 0, New Byte(2 * Dev.DigitalOutputs.Count + 2 * Dev.AnalogOutputs.Count - 1) {})
        Finally
            TesterClient?.Disconnect()
            TesterClient = Nothing
        End Try
    End Sub

    ''' <summary>Makes a collection hold count items named by position, on the first read or when the count changes.</summary>
    Private Sub Fit(Of T As {GenIOItem, New})(items As ObservableCollection(Of T), count As Integer, prefix As String)
        ' Items are rebuilt only when the board reports a different count, and a rebuild discards
        ' the old items with their values.
        If items.Count = count Then Return
        Dev.OnUi(Sub()
                     items.Clear()
                     For i = 1 To count
                         items.Add(New T With {.Name = $"{prefix} {i}"})
                     Next
                 End Sub)
    End Sub

    Private Sub ReadIO()
        ' The IO area starts with five count bytes: digital inputs, digital outputs, analog
        ' inputs, analog outputs and actions.
        Dim counts = Dev.Read(GenIODevice.AREAS.IO, 0, 5)
        Dim nDI = counts(0), nDO = counts(1), nAI = counts(2), nAO = counts(3), nACT = counts(4)
        ' Digital values and actions take one byte each and analog values take two. Counts
        ' 2,3,1,1,0 give 2 + 3 + 2 + 2 + 0 = 9 bytes read from offset 5.
        Dim data = Dev.Read(GenIODevice.AREAS.IO, 5, nDI + nDO + 2 * nAI + 2 * nAO + nACT)
        Fit(Dev.DigitalInputs, nDI, "DI")
        Fit(Dev.DigitalOutputs, nDO, "DO")
        Fit(Dev.AnalogInputs, nAI, "AI")
        Fit(Dev.AnalogOutputs, nAO, "AO")
        Fit(Dev.Actions, nACT, "Action")
        ' p walks the data in the same order as the length sum above. Changing one order without
        ' the other shifts every later value.
        Dim p = 0
        For Each item In Dev.DigitalInputs
            item.Value = CType(data(p), DigitalInput.STATES)
            p += 1
        Next
        For Each item In Dev.DigitalOutputs
            item.Value = data(p)
            p += 1
        Next
        For Each item In Dev.AnalogInputs
            item.Value = BitConverter.ToUInt16(data, p)
            p += 2
        Next
        For Each item In Dev.AnalogOutputs
            item.Value = BitConverter.ToUInt16(data, p)
            p += 2
        Next
        For Each item In Dev.Actions
            item.Value = CType(data(p), BoardAction.STATES)
            p += 1
        Next
    End Sub

    ''' <summary>
    ''' The FORCE area takes one flag byte per digital output, then one value byte per output, then
    ''' each analog output's ForcedValue as BitConverter bytes.
    ''' </summary>
    Private Sub WriteForce(flags As IEnumerable(Of Boolean), values As IEnumerable(Of Boolean))
        Dim data As New List(Of Byte)
        data.AddRange(flags.Select(Function(f) CByte(If(f, 1, 0))))
        data.AddRange(values.Select(Function(v) CByte(If(v, 1, 0))))
        For Each ao In Dev.AnalogOutputs
            data.AddRange(BitConverter.GetBytes(ao.ForcedValue))
        Next
        Dev.Write(GenIODevice.AREAS.FORCE, 0, data)
    End Sub

    ''' <summary>Reads the counts, then the head again with the data, which is parsed only when its counts are those of the first read.</summary>
    Private Sub ReadStatistics()
        Dim counts = Dev.Read(GenIODevice.AREAS.STATS, 9, 3)
        Dim nInc = counts(0), nGrp = counts(1), nCnt = counts(2)
        ' Reads the 12-byte head, then 9 bytes per incidence, 4 per group and 8 per counter.
        ' Counts 2,1,3 read 12 + 18 + 4 + 24 = 58 bytes.
        Dim data = Dev.Read(GenIODevice.AREAS.STATS, 0, 12 + nInc * 9 + nGrp * 4 + nCnt * 8)
        ' If the counts changed between the two reads, the offsets below would be wrong. This
        ' cycle then skips the statistics and the next cycle tries again.
        If data(9) <> nInc OrElse data(10) <> nGrp OrElse data(11) <> nCnt Then Return
        Dev.UseDateTime = (data(0) And 1) = 1
        Dim d = BitConverter.ToUInt32(data, 1), t = BitConverter.ToUInt32(data, 5)
        ' d packs year*10000 + month*100 + day and t packs hour*10000 + minute*100 + second, so t
        ' = 134502 gives 13:45:02. New Date throws on a field out of range.
        Dev.DataTimeStamp = New Date(CInt(d \ 10000), CInt(d \ 100 Mod 100), CInt(d Mod 100), CInt(t \ 10000), CInt(t \ 100 Mod 100), CInt(t Mod 100))
        Fit(Dev.Incidences, nInc, "Incidence")
        Fit(Dev.IncidenceGroups, nGrp, "Group")
        Fit(Dev.Counters, nCnt, "Counter")
        Dim p = 12
        For Each inc In Dev.Incidences
            inc.GroupCode = data(p)
            Dim first = BitConverter.ToUInt32(data, p + 1), second = BitConverter.ToUInt32(data, p + 5)
            ' Bit 0 of byte 0 decides whether the two words of each incidence are a date and a
            ' time or an operation and a value.
            If Dev.UseDateTime Then
                inc.OperationDate = first
                inc.OperationTime = second
            Else
                inc.Operation = first
                inc.Value = second
            End If
            p += 9
        Next
        For Each grp In Dev.IncidenceGroups
            grp.Value = BitConverter.ToUInt32(data, p)
            p += 4
        Next
        For Each cnt In Dev.Counters
            cnt.Partial = BitConverter.ToUInt32(data, p)
            cnt.Total = BitConverter.ToUInt32(data, p + 4)
            p += 8
        Next
    End Sub

    ''' <summary>Writes the cycle's values as a CSV line to the data log and to the tester broker.</summary>
    Private Sub LogCycle()
        ' Names and values are built in the same order, so each value falls under its own column.
        ' Actions are not logged.
        Dim names = Dev.DigitalInputs.Select(Function(i) i.Name).Concat(Dev.DigitalOutputs.Select(Function(i) i.Name)).Concat(Dev.AnalogInputs.Select(Function(i) i.Name)).Concat(Dev.AnalogOutputs.Select(Function(i) i.Name))
        Dim values = Dev.DigitalInputs.Select(Function(i) i.Value.ToString()).Concat(Dev.DigitalOutputs.Select(Function(i) i.Value.ToString())).Concat(Dev.AnalogInputs.Select(Function(i) i.Value.ToString())).Concat(Dev.AnalogOutputs.Select(Function(i) i.Value.ToString()))
        Dim line = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & ";" & String.Join(";", values)
        SyncLock Me
            If DataLog IsNot Nothing Then
                ' The header comes before the first line of each file and uses the names of that
                ' cycle.
                If Not DataLogHeader Then DataLog.WriteLine("Time;" & String.Join(";", names))
                DataLogHeader = True
                DataLog.WriteLine(line)
            End If
        End SyncLock
        ' The same line goes to the tester broker whether or not a log file is open.
        TesterClient?.Publish("genio/tester", Encoding.UTF8.GetBytes(line))
    End Sub
End Class
