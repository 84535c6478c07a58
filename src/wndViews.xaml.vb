Imports System.Runtime.CompilerServices
Imports GenIOLib

Partial Public Class wndViews
    Property Views As New List(Of GenIOView)

    Async Sub SetDevice(Dev As GenIODevice, Optional MustAwait As Boolean = False)
        ' With MustAwait set, control returns to the caller and DataContext changes one second
        ' later.
        If MustAwait Then Await Task.Delay(1000)
        DataContext = Dev
    End Sub

End Class
