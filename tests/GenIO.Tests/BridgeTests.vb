''' <summary>The bridge window's Devices, Select and Cancel against a board with two slaves.</summary>
Public Class BridgeTests
    <Fact>
    Public Sub SlavesAreListedSelectedAndTheBridgeClosed()
        Using tb As New TestBoard
            Dim dev = tb.Device()
            Dim bridge As New BridgeProcess(dev) With {.Operation = BridgeProcess.OPERATIONS.GET_LIST}
            TestBoard.RunToEnd(bridge)
            ' The names come back in the board's order, so SlaveIndex counts from zero: 1 picks
            ' "Pump", and the second test shows that 2 is past the end.
            Assert.Equal({"Boiler", "Pump"}, dev.SlaveDevices.Select(Function(s) s.Name))
            bridge.Operation = BridgeProcess.OPERATIONS.SELECT_SLAVE
            bridge.SlaveIndex = 1
            TestBoard.RunToEnd(bridge)
            ' A selection the board accepts ends the run as ProcessStopped rather than as an
            ' error.
            Assert.Equal(GenIOProcess.PROCESS_STATE.ProcessStopped, bridge.Status)
            Assert.Equal(1, tb.Board.SelectedSlave)
            bridge.Operation = BridgeProcess.OPERATIONS.CLOSE
            TestBoard.RunToEnd(bridge)
            ' CLOSE puts the board back to -1, the same value it reports when no slave was ever
            ' selected.
            Assert.Equal(-1, tb.Board.SelectedSlave)
        End Using
    End Sub

    <Fact>
    Public Sub SlaveTheBoardHasNotIsRefused()
        Using tb As New TestBoard
            Dim bridge As New BridgeProcess(tb.Device()) With {.Operation = BridgeProcess.OPERATIONS.SELECT_SLAVE, .SlaveIndex = 2}
            TestBoard.RunToEnd(bridge)
            ' With two slaves the valid indexes are 0 and 1, so 2 ends in ProcessError and the
            ' board's selection stays at -1.
            Assert.Equal(GenIOProcess.PROCESS_STATE.ProcessError, bridge.Status)
            Assert.Equal(-1, tb.Board.SelectedSlave)
        End Using
    End Sub
End Class
