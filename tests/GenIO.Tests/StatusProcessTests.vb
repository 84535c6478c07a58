''' <summary>Start and Stop of the main window: the status process against the stand-in board.</summary>
Public Class StatusProcessTests
    <Fact>
    Public Sub ClosedLoopFillsTheGridsAndFinishesAfterStop()
        Using tb As New TestBoard
            Dim dev = tb.Device()
            ' RunToEnd's lambda runs on the test thread while the process works. The process
            ' finishes only after Stop.
            Dim pr As New StatusProcess(dev) With {.Mode = StatusProcess.STATUS_MODE.ClosedLoop}
            TestBoard.RunToEnd(pr, Sub()
                                       Assert.True(dev.IsConnected, "connected when Start returns, as the next requery of Stop sees it")
                                       ' This waits until the device holds its four action entries
                                       ' before checking that the process is still running.
                                       TestBoard.WaitFor(Function() dev.Actions.Count = 4)
                                       Assert.Equal(GenIOProcess.PROCESS_STATE.ProcessRunning, pr.Status)
                                       pr.Stop()
                                   End Sub)
            Assert.Equal({"DI 1", "DI 8"}, {dev.DigitalInputs.First().Name, dev.DigitalInputs.Last().Name})
            Assert.Equal({8, 8, 4, 4}, {dev.DigitalOutputs.Count, dev.DigitalInputs.Count, dev.AnalogInputs.Count, dev.AnalogOutputs.Count})
            ' Every input has been read at least once, so none is left in the NONE state.
            Assert.All(dev.DigitalInputs, Sub(i) Assert.NotEqual(DigitalInput.STATES.NONE, i.Value))
            Assert.Equal(GenIOProcess.PROCESS_STATE.ProcessStopped, pr.Status)
            ' Finishing the process also closes the link.
            Assert.False(dev.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub OpenLoopForcesAnOutputAgainstItsInput()
        Using tb As New TestBoard
            Dim dev = tb.Device()
            Dim pr As New StatusProcess(dev) With {.Mode = StatusProcess.STATUS_MODE.OpenLoop}
            TestBoard.RunToEnd(pr, Sub()
                                       ' Outputs can be forced only once the first status read has
                                       ' filled the grid.
                                       TestBoard.WaitFor(Function() dev.DigitalOutputs.Count = 8)
                                       ' The forced value is set before Forced is switched on.
                                       dev.DigitalOutputs(0).ForcedValue = True
                                       dev.DigitalOutputs(0).Forced = True
                                       ' An analog output is forced through ForcedValue alone,
                                       ' with no Forced flag set.
                                       dev.AnalogOutputs(1).ForcedValue = 1234
                                       ' Open loop shows the output forced to 1 while its matching
                                       ' input still reads OFF, along with the forced analog
                                       ' value.
                                       TestBoard.WaitFor(Function() dev.DigitalInputs(0).Value = DigitalInput.STATES.OFF AndAlso dev.DigitalOutputs(0).Value = 1 AndAlso dev.AnalogOutputs(1).Value = 1234)
                                       pr.Stop()
                                   End Sub)
            ' The board's FORCE area (24 bytes), read with a frame of its own: Stop released every force.
            Dim force = tb.Board.Handle({2, 1, 1, 6, 2, 0, 0, 0, 0, 24, 34, 3})
            ' All 24 bytes of the FORCE area read zero after Stop.
            Assert.Equal(New Byte(23) {}, force.Skip(4).Take(24))
        End Using
    End Sub

    <Fact>
    Public Sub AutomaticTestStepsThroughTheOutputsAndEnds()
        Using tb As New TestBoard
            Dim dev = tb.Device()
            Dim pr As New StatusProcess(dev) With {.Mode = StatusProcess.STATUS_MODE.AutomaticTest}
            TestBoard.RunToEnd(pr, Sub()
                                       ' Each pass expects exactly one output on. For example, at
                                       ' i = 2 the expected values are 0,0,1,0,0,0,0,0.
                                       For i = 0 To 7
                                           ' The loop variable is copied so that the lambda sees
                                           ' this pass's value.
                                           Dim only = i
                                           TestBoard.WaitFor(Function() dev.DigitalOutputs.Count = 8 AndAlso dev.DigitalOutputs.Select(Function(o) o.Value).SequenceEqual(Enumerable.Range(0, 8).Select(Function(k) CByte(If(k = only, 1, 0)))))
                                           ' AutotestAdvance moves the test to the next output.
                                           ' After the eighth advance the process ends without a
                                           ' Stop call.
                                           pr.AutotestAdvance()
                                       Next
                                   End Sub)
            Assert.Equal(GenIOProcess.PROCESS_STATE.ProcessStopped, pr.Status)
        End Using
    End Sub

    <Fact>
    Public Sub StatisticsAreReadAndCountersCleared()
        Using tb As New TestBoard
            Dim dev = tb.Device()
            Dim pr As New StatusProcess(dev) With {.StatisticsEnabled = True}
            TestBoard.RunToEnd(pr, Sub()
                                       ' This waits until eight counters exist, the first has
                                       ' counted past 4, and ten incidences are listed.
                                       TestBoard.WaitFor(Function() dev.Counters.Count = 8 AndAlso dev.Counters(0).Partial > 4 AndAlso dev.Incidences.Count = 10)
                                       ' Each partial counter is matched by incidence group
                                       ' values, so the two sums agree.
                                       Assert.Equal(CUInt(dev.Counters.Sum(Function(c) c.Partial)), CUInt(dev.IncidenceGroups.Sum(Function(g) g.Value)))
                                       ' A counter's Total equals the highest Operation number
                                       ' among the incidences of its group.
                                       Assert.Equal(dev.Counters(0).Total, dev.Incidences.Where(Function(i) i.GroupCode = 0).Max(Function(i) i.Operation))
                                       ' Each cycle's values, seen once its last counter changes, must agree while the cleared incidences fill up again.
                                       Dim disagreements = 0
                                       ' The handler runs whenever the last counter changes. It
                                       ' counts a cycle that breaks the sum rule or shows a
                                       ' partial above its total.
                                       AddHandler dev.Counters.Last().PropertyChanged, Sub(s, e) If dev.Counters.Sum(Function(c) CLng(c.Partial)) <> dev.IncidenceGroups.Sum(Function(g) CLng(g.Value)) OrElse dev.Counters.Any(Function(c) c.Partial > c.Total) Then disagreements += 1
                                       For round = 1 To 5
                                           ' Each round starts a clear and waits until it is Done
                                           ' and the incidence list has shrunk, then waits until
                                           ' the list is full again at ten.
                                           dev.ClearCounters = GenIODevice.DELETE_STATES.Started
                                           TestBoard.WaitFor(Function() dev.ClearCounters = GenIODevice.DELETE_STATES.Done AndAlso dev.Incidences.Count < 10)
                                           TestBoard.WaitFor(Function() dev.Incidences.Count = 10)
                                       Next
                                       ' After five clears, the partial has been reset while Total
                                       ' kept counting, so Partial ends more than 3 below Total.
                                       Assert.True(dev.Counters(0).Partial < dev.Counters(0).Total - 3)
                                       pr.Stop()
                                       ' Disagreements are checked only after Stop, once no more
                                       ' cycles can change the counters.
                                       Assert.Equal(0, disagreements)
                                   End Sub)
            Assert.InRange(dev.DataTimeStamp, Date.Now.AddSeconds(-10), Date.Now)
            ' The data timestamp is recent, while UseDateTime stays false.
            Assert.False(dev.UseDateTime)
        End Using
    End Sub

    <Fact>
    Public Sub DataLogAndTesterGetALinePerCycle()
        Dim port = TestBoard.FreePort()
        Using tb As New TestBoard(mqttPort:=port)
            ' The environment is reset with MQTT enabled toward the board's own port, and the
            ' board gathers the tester lines it receives as TesterLines.
            Globals.SetEnvironment(tb.Folder, "EN", 300, 1, New MqttSetup With {.IsEnabled = True, .Broker = "127.0.0.1", .Port = port})
            Dim file = Path.Combine(tb.Folder, "IO.csv")
            Dim dev = tb.Device()
            Dim pr As New StatusProcess(dev)
            pr.EnableDataLogging(file)
            TestBoard.RunToEnd(pr, Sub()
                                       TestBoard.WaitFor(Function() tb.Board.TesterLines.Count > 3)
                                       pr.Stop()
                                   End Sub)
            ' The log file is read only after Close.
            pr.Close()
            Dim lines = IO.File.ReadAllLines(file)
            Assert.StartsWith("Time;DI 1;DI 2;", lines(0))
            Assert.EndsWith(";AO 3;AO 4", lines(0))
            Assert.True(lines.Length > 3)
            ' Each line has 25 fields: Time plus 8 DI, 8 DO, 4 AI and 4 AO. This holds for the
            ' header as well.
            Assert.All(lines, Sub(l) Assert.Equal(25, l.Split(";"c).Length))
            ' A line the tester received also appears, character for character, in the log.
            Assert.Contains(tb.Board.TesterLines.First(), lines)
        End Using
    End Sub

    <Fact>
    Public Sub BoardGoingAwayEndsTheRun()
        Using tb As New TestBoard
            Dim dev = tb.Device()
            Dim pr As New StatusProcess(dev)
            TestBoard.RunToEnd(pr, Sub()
                                       TestBoard.WaitFor(Function() dev.DigitalInputs.Count = 8)
                                       ' The board is stopped mid-run, so the next exchange fails.
                                       tb.Board.Stop()
                                   End Sub)
            ' The failure still raises OnProcessFinished, so RunToEnd returns, but the state is
            ' ProcessError rather than ProcessStopped.
            Assert.Equal(GenIOProcess.PROCESS_STATE.ProcessError, pr.Status)
            Assert.False(dev.IsConnected)
        End Using
    End Sub
End Class
