''' <summary>Lists the slave boards behind the board, selects one, or closes the bridge.</summary>
Public Class BridgeProcess
    Inherits GenIOProcess

    ''' <summary>
    ''' Work branches on this value, so Operation, and SlaveIndex for SELECT_SLAVE, must be set
    ''' before Start.
    ''' </summary>
    Public Enum OPERATIONS
        GET_LIST
        SELECT_SLAVE
        CLOSE
    End Enum

    Private Const NameLength As Integer = 16

    Public Property Operation As OPERATIONS
    Public Property SlaveIndex As Byte

    Public Sub New(device As GenIODevice)
        MyBase.New(device)
    End Sub

    Protected Overrides Sub Work()
        Select Case Operation
            Case OPERATIONS.GET_LIST
                ' The SLAVES area begins with a count byte followed by count names of NameLength
                ' bytes each; a count of 3 reads 48 bytes from offset 1, which Read splits into
                ' frames of at most MaxChunk bytes.
                Dim count = Dev.Read(GenIODevice.AREAS.SLAVES, 0, 1)(0)
                Dim names = Dev.Read(GenIODevice.AREAS.SLAVES, 1, count * NameLength).ToList()
                ' Work runs on a background thread, so the list is rebuilt on the device's
                ' creating thread, where the windows bind to it.
                Dev.OnUi(Sub()
                             Dev.SlaveDevices.Clear()
                             For i = 0 To count - 1
                                 Dev.SlaveDevices.Add(New SlaveDevice With {.Name = ParametersEvaluator.GetText(names, i * NameLength, NameLength)})
                             Next
                         End Sub)
                Log.Info($"{count} slave devices")
            Case OPERATIONS.SELECT_SLAVE
                ' SlaveIndex goes as the single argument byte after the operation code.
                Dev.Exec(GenIODevice.OPS.SELECT_SLAVE, SlaveIndex)
                Log.Info($"Slave {SlaveIndex} selected")
            Case OPERATIONS.CLOSE
                Dev.Exec(GenIODevice.OPS.CLOSE_BRIDGE)
                Log.Info("Bridge closed")
        End Select
    End Sub
End Class
