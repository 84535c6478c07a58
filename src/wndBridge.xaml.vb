' Shows a window that drives a BridgeProcess for the device passed in, letting the user list,
' select or close slave devices through three bound commands. Each command's action sets the
' process Operation and then calls Start. Every command is enabled only while the device is not
' connected. When the process raises OnProcessFinished, the window asks WPF to re-check which
' commands are enabled.
Imports System.Windows
Imports System.Windows.Input
Imports GenIOLib
Imports GenIOTerminal.UI

Public Class wndBridge
    Dim Dev As GenIODevice
    Dim Bridge As BridgeProcess
    Public Property CmdGetDevices As RelayCommand(Of Object)
    Public Property CmdCancel As RelayCommand(Of Object)
    Public Property CmdSelect As RelayCommand(Of Object)

    ''' <summary>
    ''' The command properties raise no change notification, so they are filled before the window
    ''' becomes its own DataContext and the bindings read them.
    ''' </summary>
    Public Sub New(Dev As GenIODevice)
        CmdGetDevices = New RelayCommand(Of Object)(AddressOf DoGetDevices, AddressOf CanGetDevices)
        CmdCancel = New RelayCommand(Of Object)(AddressOf DoCancel, AddressOf CanCancel)
        CmdSelect = New RelayCommand(Of Object)(AddressOf DoSelect, AddressOf CanSelect)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        Me.Dev = Dev
        Me.DataContext = Me
        dgrDevices.DataContext = Dev
        Bridge = New BridgeProcess(Dev)
        ' Without this handler, the buttons would keep their old enabled state after the process
        ' ends.
        AddHandler Bridge.OnProcessFinished, AddressOf BridgeProcessEnd
        lblState.DataContext = Bridge
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    Public Function CanGetDevices(Sender As Object) As Boolean
        Return Not Dev.IsConnected
    End Function
    Public Sub DoGetDevices(Sender As Object)
        Bridge.Operation = BridgeProcess.OPERATIONS.GET_LIST
        Bridge.Start()
    End Sub
    Public Function CanCancel(Sender As Object) As Boolean
        Return Not Dev.IsConnected
    End Function
    Public Sub DoCancel(Sender As Object)
        Bridge.Operation = BridgeProcess.OPERATIONS.CLOSE
        Bridge.Start()
    End Sub
    Public Function CanSelect(Sender As Object) As Boolean
        ' SelectedIndex is -1 when no row is selected, so this check keeps the CByte call in
        ' DoSelect from getting a negative value.
        Return Not Dev.IsConnected AndAlso Dev.SlaveDevices.Count > 0 AndAlso Not dgrDevices.SelectedIndex < 0
    End Function
    Public Sub DoSelect(Sender As Object)
        Bridge.Operation = BridgeProcess.OPERATIONS.SELECT_SLAVE
        ' CByte throws an OverflowException for a row index above 255.
        Bridge.SlaveIndex = CByte(dgrDevices.SelectedIndex)
        Bridge.Start()
    End Sub

    Public Sub BridgeProcessEnd(Sender As Object)
        ' Invoke runs the requery on the window's dispatcher thread, whichever thread raised the
        ' event.
        Me.Dispatcher.Invoke(Sub() CommandManager.InvalidateRequerySuggested())
    End Sub
End Class
