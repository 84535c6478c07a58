''' <summary>
''' Window that passes a given device straight to its ucActions1 control.
''' </summary>
Public Class wndActions

    Public Sub SetDevice(ByVal Dev As GenIOLib.GenIODevice)
        ucActions1.SetDevice(Dev)
    End Sub

End Class
