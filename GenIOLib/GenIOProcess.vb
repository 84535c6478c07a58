Imports System.Runtime.CompilerServices

''' <summary>
''' Work done with a board on a thread of its own: Start connects, on the caller's thread so that
''' IsConnected holds when it returns, and runs it; OnProcessFinished tells when it has ended, also
''' after a link error, which is logged.
''' </summary>
Public MustInherit Class GenIOProcess
    Implements INotifyPropertyChanged

    Public Enum PROCESS_STATE
        ProcessStopped
        ProcessRunning
        ProcessError
    End Enum

    Public Event OnProcessFinished(Sender As Object)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected ReadOnly Dev As GenIODevice
    Protected StopRequested As Boolean

    Public Sub New(device As GenIODevice)
        Dev = device
    End Sub

    Private _Status As PROCESS_STATE
    Public Property Status As PROCESS_STATE
        Get
            Return _Status
        End Get
        Protected Set(value As PROCESS_STATE)
            _Status = value
            Notify()
        End Set
    End Property

    Protected Sub Notify(<CallerMemberName> Optional prop As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    Public Sub Start()
        StopRequested = False
        Status = PROCESS_STATE.ProcessRunning
        Dim connected = Dev.Connect()
        Dim worker As New Thread(Sub() Run(connected)) With {.IsBackground = True}
        worker.Start()
    End Sub

    ''' <summary>Asks the work to end after its current step.</summary>
    Public Sub [Stop]()
        StopRequested = True
    End Sub

    Public Overridable Sub Close()
        StopRequested = True
    End Sub

    Protected MustOverride Sub Work()

    Private Sub Run(connected As Boolean)
        Try
            If Not connected Then
                Status = PROCESS_STATE.ProcessError
            Else
                Work()
                Status = PROCESS_STATE.ProcessStopped
            End If
        Catch ex As Exception
            Log.Error($"{Me.GetType().Name}: {ex.GetBaseException().Message}")
            Status = PROCESS_STATE.ProcessError
        Finally
            Dev.Close()
        End Try
        Finished()
    End Sub

    Protected Overridable Sub Finished()
        RaiseEvent OnProcessFinished(Me)
    End Sub
End Class
