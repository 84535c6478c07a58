' Makes the given device this control's DataContext, so bindings resolve against it.
Imports GenIOLib
Imports Syncfusion.UI.Xaml.Grid

Public Class ucActions

    Public Sub SetDevice(Dev As GenIODevice)
        DataContext = Dev
    End Sub

End Class
