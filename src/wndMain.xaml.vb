' Main window of a device test tool. Its commands are bound from the markup, and their Can* checks
' depend mostly on whether the current GenIODevice is connected and on the active user's level.
' Loaded prepares logging, folders, the library environment, the connection list, users and
' cross-thread collection access. Play builds a new device, chooses its transport from the
' selected port string, rebinds the grids to it and starts a StatusProcess. When that process
' finishes, StatusProcessEnd cleans up on the UI thread. The Dev and Pr fields are shared by every
' handler, and Pr stays Nothing until the first Play.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Net.NetworkInformation
Imports GenIOTerminal.UI
Imports Microsoft.Win32
Imports Syncfusion.Windows.Tools.Controls
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports GenIOLib

Public Class wndMain
    ''' <summary>
    ''' Each command pairs a Do* action with a Can* predicate. Some predicates also change the UI:
    ''' CanPlay switches cmbPorts on and off.
    ''' </summary>
    Public Property CmdPlay As New RelayCommand(Of Object)(AddressOf DoPlay, AddressOf CanPlay)
    Public Property CmdStop As New RelayCommand(Of Object)(AddressOf DoStop, AddressOf CanStop)
    Public Property CmdDeleteCounters As New RelayCommand(Of Object)(AddressOf DoDeleteCounters, AddressOf CanDeleteCounters)
    Public Property CmdSaveCounters As New RelayCommand(Of Object)(AddressOf DoSaveCounters, AddressOf CanSaveCounters)
    Public Property CmdUpload As New RelayCommand(Of Object)(AddressOf DoUpload, AddressOf CanUpload)
    Public Property CmdSections As New RelayCommand(Of Object)(AddressOf DoSectionsMgr, AddressOf CanSectionsMgr)
    Public Property CmdTerminal As New RelayCommand(Of Object)(AddressOf DoTerminal, AddressOf CanTerminal)
    Public Property CmdBridge As New RelayCommand(Of Object)(AddressOf DoBridge, AddressOf CanBridge)
    Public Property CmdSetUser As New RelayCommand(Of Object)(AddressOf DoSetUser, AddressOf CanSetUser)
    Public Property CmdManageUsers As New RelayCommand(Of Object)(AddressOf DoManageUsers, AddressOf CanManageUsers)
    Public Property CmdLogData As New RelayCommand(Of Object)(AddressOf DoLogData, AddressOf CanLogData)
    Public Property CmdSetup As New RelayCommand(Of Object)(AddressOf DoSetup, AddressOf CanSetup)
    Public Property CmdParameters As New RelayCommand(Of Object)(AddressOf DoParameters, AddressOf CanParameters)
    Public Property CmdCustomView As New RelayCommand(Of Object)(AddressOf DoCustomView, AddressOf CanCustomView)
    Public Property CmdCloudSetup As New RelayCommand(Of Object)(AddressOf DoCloudSetup, AddressOf CanCloudSetup)
    Public Property CmdSCPUpload As New RelayCommand(Of Object)(AddressOf DoSCPUpload, AddressOf CanSCPUpload)

    ''' <summary>
    ''' Created here so the predicates that read Dev.IsConnected work before any Play. DoPlay
    ''' replaces it with a new instance on every run.
    ''' </summary>
    Private Dev As New GenIODevice
    ''' <summary>
    ''' Assigned only in DoPlay, which is why the closing, logging, focus and key handlers check it
    ''' for Nothing first.
    ''' </summary>
    Private Pr As StatusProcess
    ''' <summary>
    ''' Both secondary windows are tracked so they are opened once and reused. Their Closed handlers
    ''' reset the fields to Nothing, so the next use creates a new window.
    ''' </summary>
    Private WithEvents ActionsViewer As wndActions
    Private WithEvents wViews As wndViews

    Private Sub wndMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Logger.EnableLog()
            Globals.Log.Info(My.Resources.GenIOMsg.LogStartApp)

            Title = $"GenIO {System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()}"
            ' Exports is the default folder for the counters and IO-log save dialogs below.
            ' Creating an existing directory does nothing.
            IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "Exports")
            IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "Work")

            ' The tester's MQTT settings are bundled and passed to the library together with the
            ' language, timeout and packet-gap settings. This happens before connections and users
            ' are loaded. The stored language number is cast to Setup.LANGUAGES and passed by its
            ' member name.
            Dim m As New MqttSetup
            m.IsEnabled = Application.GenioTesterEnabled
            m.Broker = My.Settings.TesterMQTTBroker
            m.Port = My.Settings.TesterMQTTPort
            GenIOLib.Globals.SetEnvironment(AppDomain.CurrentDomain.BaseDirectory, CType(My.Settings.Language, Setup.LANGUAGES).ToString, My.Settings.DefaultTimeOut, My.Settings.DefaultGapPacketTime, m)
            Dim splash As New wndSplash()
            splash.Show()
            Connections.Load()

            Connections.ProtocolAddress = My.Settings.ProtocolAddress
            GenIOLib.GenIOUser.LoadUsers()
            menUser.DataContext = GenIOLib.GenIOUser.ActiveUser
            menManageUsers.DataContext = Me
            menChangeUser.DataContext = Me
            cmbPorts.ItemsSource = Connections.Availables

            ' The last used port is restored only if it is still in the available list. Otherwise
            ' nothing is selected and CanPlay stays false until the user picks a port.
            If Not (My.Settings.GenIOPort = "") Then
                If (cmbPorts.Items.Contains(My.Settings.GenIOPort)) Then
                    cmbPorts.SelectedItem = My.Settings.GenIOPort
                End If
            End If

            ' The test mode list is replaced only when TestModes reports an update.
            If TestModes.Updated Then
                cmbTestMode.ItemsSource = TestModes.Availables
                cmbTestMode.SelectedIndex = 0
            End If

            DataContext = Me

            ' Selects the first mode again even when the list was not replaced above, so a mode is
            ' chosen before Play parses it.
            cmbTestMode.SelectedIndex = 0

            ' Each device collection gets its own lock object. This lets WPF bindings observe
            ' changes made to the collections from the background process thread.
            BindingOperations.EnableCollectionSynchronization(Dev.DigitalInputs, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.DigitalOutputs, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.AnalogInputs, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.AnalogOutputs, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.Actions, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.Incidences, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.IncidenceGroups, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.Counters, New Object())
            BindingOperations.EnableCollectionSynchronization(Dev.SlaveDevices, New Object())

            menuMain.Visibility = Visibility.Collapsed
            menuMain.Visibility = Visibility.Visible
        Catch ex As Exception
            Globals.Log.Error("Fatal: Error on Starting Application")
            Globals.Log.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns data logging off on close, but only if a process was ever created.
    ''' </summary>
    Private Sub wndMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Pr IsNot Nothing Then
            Pr.DisableDataLogging()
        End If
    End Sub

    Sub StartConnection()
        If (Not cmbPorts.SelectedValue Is Nothing) Then
            ' The cloud flag is cleared first so an earlier cloud session does not carry over into
            ' a serial or TCP one.
            GenIOLib.Globals.SetCloudParameters(False)
            If (cmbPorts.SelectedValue.ToString.Contains(":") Or (cmbPorts.SelectedValue.ToString = "CLOUD M2M")) Then
                If cmbPorts.SelectedValue.ToString = "CLOUD M2M" Then
                    GenIOLib.Globals.SetCloudParameters(True)
                    ' Without a stored client id, the cloud setup dialog opens first, and the device
                    ' takes the id that it stored.
                    If My.Settings.CloudClientId Is Nothing Then
                        Dim cloud As New wndCloud
                        cloud.ShowDialog()
                    End If
                    Dev.SetIpAndPort(My.Settings.CloudServerIp, 13000, My.Settings.CloudClientId)
                Else
                    Dim AddressPort() As String = cmbPorts.SelectedValue.ToString.Split(":"c)
                    ' The port text is converted to UInt16, so a non-numeric port or one above
                    ' 65535 throws here.
                    Dev.SetIpAndPort(AddressPort(0), CType(AddressPort(1), UInt16), Nothing)
                End If
            ElseIf cmbPorts.SelectedValue.ToString = "MQTT" Then
                Dev.SetMqttIpAndPort(My.Settings.MQTTBroker, My.Settings.MQTTPort)
            Else
                ' The stored baud setting is a number cast to Connections.BAUDS before it is
                ' turned into a rate.
                Dev.SetCommAndBauds(Connections.GetCOMFromAvailable(cmbPorts.SelectedValue), Connections.GetBauds(CType(My.Settings.Bauds, Connections.BAUDS)))
            End If
        End If

    End Sub

#Region "Commands Methods"
    ''' <summary>
    ''' While connected, the port combo is disabled so the port cannot change mid-session. Play also
    ''' needs a selected port.
    ''' </summary>
    Public Function CanPlay(Sender As Object) As Boolean
        cmbPorts.IsEnabled = Not Dev.IsConnected
        Return (cmbPorts.SelectedIndex >= 0) And Not Dev.IsConnected
    End Function
    Public Sub DoPlay(Sender As Object)
        ' A new device per run. Every grid below is rebound because each one would otherwise still
        ' show the previous instance.
        Dev = New GenIODevice

        StartConnection()
        dgrInputs.DataContext = Dev
        dgrOutputs.DataContext = Dev
        dgrAnaInputs.DataContext = Dev
        dgrAnaOutputs.DataContext = Dev
        dgrActions.DataContext = Dev
        dgrIncidences.DataContext = Dev
        dgrGroupIncidences.DataContext = Dev
        dgrCounters.DataContext = Dev
        pgCommunicating.DataContext = Dev
        txtCountersFrom.DataContext = Dev
        tabGPIO.DataContext = Dev

        Pr = New StatusProcess(Dev)
        ' The handler is attached to each new process. StatusProcessEnd closes that process when
        ' it reports completion.
        AddHandler Pr.OnProcessFinished, AddressOf Me.StatusProcessEnd

        ' The selected mode text is parsed by name into STATUS_MODE. Text that matches no member
        ' throws.
        Pr.Mode = CType([Enum].Parse(GetType(StatusProcess.STATUS_MODE), cmbTestMode.SelectedValue), StatusProcess.STATUS_MODE)

        ' In ClosedLoop mode, output columns 2 and 3 and analog output column 2 are hidden by zero
        ' width. Other modes restore them to their maximum width and open or reuse the actions
        ' window.
        If Pr.Mode = StatusProcess.STATUS_MODE.ClosedLoop Then
            dgrOutputs.Columns(2).Width = 0
            dgrOutputs.Columns(3).Width = 0
            dgrAnaOutputs.Columns(2).Width = 0
        Else
            dgrOutputs.Columns(2).Width = dgrOutputs.Columns(2).MaximumWidth
            dgrOutputs.Columns(3).Width = dgrOutputs.Columns(3).MaximumWidth
            dgrAnaOutputs.Columns(2).Width = dgrAnaOutputs.Columns(2).MaximumWidth

            If ActionsViewer Is Nothing Then
                ActionsViewer = New wndActions
                ActionsViewer.SetDevice(Dev)
                ActionsViewer.Show()
                AddHandler ActionsViewer.Closed, AddressOf Me.ActionsViewerClosed
            Else
                ActionsViewer.SetDevice(Dev)
            End If
        End If
        ' An open views window is moved to the new device. It gets True here, while DoCustomView
        ' passes False on first open.
        If wViews IsNot Nothing Then wViews.SetDevice(Dev, True)
        ' Started last, after bindings, handlers and mode are in place.
        Pr.Start()
    End Sub
    Private Sub ActionsViewerClosed(sender As Object, e As EventArgs)
        ActionsViewer = Nothing
    End Sub

    Public Function CanStop(Sender As Object) As Boolean
        Return (Dev.IsConnected)
    End Function
    Public Sub DoStop(Sender As Object)
        ' Only requests the stop. Cleanup and re-enabling of commands happen later in
        ' StatusProcessEnd.
        dockingManager.SelectItem(tabGPIO)
        Pr.Stop()
    End Sub

    Public Function CanDeleteCounters(Sender As Object) As Boolean
        ' Guests are never allowed. Other users may clear only while connected.
        Return If(GenIOUser.ActiveUser.Level = GenIOUser.USER_LEVELS.Guest, False, Dev.IsConnected)
    End Function
    Public Sub DoDeleteCounters(Sender As Object)
        ' Clearing is requested by setting ClearCounters to Started rather than by a direct call.
        If MessageBox.Show(My.Resources.GenIOMsg.DeleteCountersQuery, "GenIO", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then Dev.ClearCounters = GenIODevice.DELETE_STATES.Started
    End Sub

    Public Function CanSaveCounters(Sender As Object) As Boolean
        Return (Dev.IsConnected)
    End Function
    ''' <summary>
    ''' Writes a semicolon-separated report: a header with local time, device identification and
    ''' timestamp, then three tables (incidences, grouped incidences, counters). Each table has a
    ''' header row taken from its grid and data rows that end in a trailing ';'. The default name is
    ''' Counters_ plus a yyMMddHHmmss stamp.
    ''' </summary>
    Public Sub DoSaveCounters(Sender As Object)
        Dim saveFileDialog1 As New SaveFileDialog With {
            .FileName = AppDomain.CurrentDomain.BaseDirectory & "Exports\" & $"Counters_{Date.Now.ToString("yyMMddHHmmss")}.csv",
            .InitialDirectory = AppDomain.CurrentDomain.BaseDirectory & "Exports"
        }
        If saveFileDialog1.ShowDialog() = True AndAlso Not saveFileDialog1.FileName = "" Then
            ' FileMode.Create overwrites an existing file of the same name.
            Dim FS As New IO.FileStream(saveFileDialog1.FileName, IO.FileMode.Create)
            Dim SW As New IO.StreamWriter(FS)
            SW.WriteLine(My.Resources.GenIOMsg.FileCntLocalTime & " " & Date.Now.ToString)
            SW.WriteLine(My.Resources.GenIOMsg.FileCntDevice & " " & Dev.Identification)
            SW.WriteLine(Dev.DataTimeStamp)
            SW.WriteLine(My.Resources.GenIOMsg.FileCntLastErrors)

            For i = 0 To dgrIncidences.Columns.Count - 1
                ' Only visible incidence columns (width above zero) go into the header. The
                ' grouped and counter headers below include every column.
                If dgrIncidences.Columns(i).Width > 0 Then SW.Write(dgrIncidences.Columns(i).HeaderText & ";")
            Next
            SW.WriteLine("")

            For Each Incid As Incidence In Dev.Incidences
                ' UseDateTime picks which incidence fields fill the third and fourth cells, so
                ' they line up with the visible headers.
                If Dev.UseDateTime Then
                    SW.WriteLine($"{Incid.Name};{Incid.GroupCode};{Incid.OperationDate};{Incid.OperationTime};")
                Else
                    SW.WriteLine($"{Incid.Name};{Incid.GroupCode};{Incid.Operation};{Incid.Value};")
                End If
            Next

            SW.WriteLine(My.Resources.GenIOMsg.FileCntGroupedErrors)
            For i = 0 To dgrGroupIncidences.Columns.Count - 1
                SW.Write(dgrGroupIncidences.Columns(i).HeaderText & ";")
            Next
            SW.WriteLine("")


            For Each Incg As IncidenceGroup In Dev.IncidenceGroups
                SW.WriteLine($"{Incg.Name};{Incg.Value};")
            Next


            SW.WriteLine(My.Resources.GenIOMsg.FileCntCounters)
            For i = 0 To dgrCounters.Columns.Count - 1
                SW.Write(dgrCounters.Columns(i).HeaderText & ";")
            Next
            SW.WriteLine("")

            For Each Countr As Counter In Dev.Counters
                SW.WriteLine($"{Countr.Name};{Countr.Partial};{Countr.Total};")
            Next

            ' Closing the writer also closes the underlying FileStream.
            SW.Close()
            Globals.Log.Info(My.Resources.GenIOMsg.CountersSaved)
        End If
    End Sub

    Public Function CanUpload(Sender As Object) As Boolean
        ' Firmware upload, like SCP upload below, is blocked for guests and allowed only while
        ' disconnected.
        Return If(GenIOUser.ActiveUser.Level = GenIOUser.USER_LEVELS.Guest, False, Not Dev.IsConnected)
    End Function
    Public Sub DoUpload(Sender As Object)
        Dim d As New FirmwareUploadWindow
        d.ShowDialog()
    End Sub

    Public Function CanSCPUpload(Sender As Object) As Boolean
        Return If(GenIOUser.ActiveUser.Level = GenIOUser.USER_LEVELS.Guest, False, Not Dev.IsConnected)
    End Function
    Public Sub DoSCPUpload(Sender As Object)
        Dim d As New ScpUploaderWindow
        d.ShowDialog()
    End Sub

    Public Function CanSectionsMgr(Sender As Object) As Boolean
        Return (Not Dev.IsConnected)
    End Function
    Public Sub DoSectionsMgr(Sender As Object)
        Dim d As New SectionsWindow
        d.ShowDialog()
    End Sub
    Public Function CanBridge(Sender As Object) As Boolean
        Return (Not Dev.IsConnected)
    End Function
    Public Sub DoBridge(Sender As Object)
        ' Configures Dev's transport from the current port selection without starting a process,
        ' then hands that device to the bridge window.
        StartConnection()
        Dim d As New wndBridge(Dev)
        d.ShowDialog()
    End Sub
    ''' <summary>
    ''' Unlike the other handlers, these take no parameter. VB's relaxed delegate conversion still
    ''' lets them be passed by AddressOf.
    ''' </summary>
    Public Function CanTerminal() As Boolean
        Return True
    End Function
    Public Sub DoTerminal()
        Dim d As New wndTerminal
        d.ShowDialog()
    End Sub
    Public Function CanSetUser(Sender As Object) As Boolean
        Return (Not Dev.IsConnected)
    End Function
    Public Sub DoSetUser(Sender As Object)
        Dim Cred As New wndCredentials
        Cred.ShowDialog()
        ' The user menu is rebound because the dialog may have changed the active user. The mode
        ' list is reloaded if TestModes reports an update.
        menUser.DataContext = GenIOLib.GenIOUser.ActiveUser
        If TestModes.Updated Then
            cmbTestMode.ItemsSource = TestModes.Availables
            cmbTestMode.SelectedIndex = 0
        End If

    End Sub
    Public Function CanManageUsers(Sender As Object) As Boolean
        Return GenIOLib.GenIOUser.ActiveUser.Level = GenIOLib.GenIOUser.USER_LEVELS.Admin
    End Function
    Public Sub DoManageUsers(Sender As Object)
        Dim d As New wndUsersManagement
        d.ShowDialog()
    End Sub

    Public Function CanLogData(Sender As Object) As Boolean
        ' Stays enabled once any process has been created, even after it has finished.
        Return Pr IsNot Nothing
    End Function
    Public Sub DoLogData(Sender As Object)
        ' The toggle has already flipped when this runs. Unchecked means stop logging and restore
        ' the idle icon and label.
        If Not tgbLogData.IsChecked Then
            Pr.DisableDataLogging()
            imgCapture.Source = New BitmapImage(New Uri("pack://application:,,,/GenIO;component/images/play64.png"))
            lblCapture.Content = My.Resources.GenIOMsg.LogData
            ' Passing Nothing removes the pulsing font animation started below.
            tgbLogData.BeginAnimation(Control.FontSizeProperty, Nothing)
        Else
            Dim saveFileDialog1 As SaveFileDialog = New SaveFileDialog With {
                .FileName = AppDomain.CurrentDomain.BaseDirectory & "Exports\" & $"IO_{Date.Now.ToString("yyMMddHHmmss")}.csv",
                .InitialDirectory = AppDomain.CurrentDomain.BaseDirectory & "Exports"
            }
            If (saveFileDialog1.ShowDialog() = True) Then
                If Not saveFileDialog1.FileName = "" Then
                    Pr.EnableDataLogging(saveFileDialog1.FileName)
                    imgCapture.Source = New BitmapImage(New Uri("pack://application:,,,/GenIO;component/images/stop64.png"))
                    lblCapture.Content = "Logging..."
                    ' The font size pulses between 10 and 12 over one second, reversing and
                    ' repeating until logging is switched off.
                    Dim da1 As New System.Windows.Media.Animation.DoubleAnimation(10, 12, New Duration(TimeSpan.FromSeconds(1)))
                    da1.RepeatBehavior = System.Windows.Media.Animation.RepeatBehavior.Forever
                    da1.AutoReverse = True
                    tgbLogData.BeginAnimation(Control.FontSizeProperty, da1)
                End If
            Else
                ' A cancelled dialog starts no logging, so the toggle goes back off.
                tgbLogData.IsChecked = False
            End If
        End If
    End Sub
    Public Function CanSetup(Sender As Object) As Boolean
        Return True
    End Function
    Public Sub DoSetup(Sender As Object)
        Dim w As New wndSetup
        w.ShowDialog()
    End Sub
    Public Function CanParameters(Sender As Object) As Boolean
        Return (Not Dev.IsConnected)
    End Function
    Public Sub DoParameters(Sender As Object)
        Dim w As New wndParameters
        w.ShowDialog()
    End Sub

    Public Function CanCustomView(Sender As Object) As Boolean
        Return (Dev.IsConnected)
    End Function
    Public Sub DoCustomView(Sender As Object)
        ' Only one views window is allowed. Further invocations do nothing while it is open.
        If wViews Is Nothing Then
            wViews = New wndViews
            AddHandler wViews.Closed, AddressOf Me.wViews_Closed
            wViews.SetDevice(Dev, False)
            wViews.Show()
        End If
    End Sub
    Private Sub wViews_Closed(sender As Object, e As EventArgs)
        wViews = Nothing
    End Sub

    Public Function CanCloudSetup(Sender As Object) As Boolean
        Return (Not Dev.IsConnected)
    End Function
    Public Sub DoCloudSetup(Sender As Object)
        Dim w As New wndCloud
        w.ShowDialog()
    End Sub

#End Region

    Private Sub cmbPorts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbPorts.SelectionChanged
        ' Every selection change is saved at once, so the next launch restores the port.
        My.Settings.GenIOPort = cmbPorts.SelectedItem
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' The process may report completion off the UI thread, so the work is marshalled through
    ''' Invoke. The requery re-evaluates every Can* predicate, which re-enables Play and the port
    ''' combo. The device status is cleared and the process closed, but Pr still refers to the
    ''' closed process.
    ''' </summary>
    Public Sub StatusProcessEnd(Sender As Object)
        Me.Dispatcher.Invoke(Sub()
                                 CommandManager.InvalidateRequerySuggested()
                                 Dev.ClearStatus()
                                 Pr.Close()
                             End Sub)
    End Sub

    Private Sub cmbPorts_DropDownOpened(sender As Object, e As EventArgs) Handles cmbPorts.DropDownOpened
        ' Refreshing on each open lets newly attached serial ports appear without a restart.
        Connections.UpdatePorts()
    End Sub


    ''' <summary>
    ''' Statistics are gathered only while the counters tab has focus and a process is running.
    ''' Losing focus turns them off again.
    ''' </summary>
    Private Sub tabCounters_GotFocus(sender As Object, e As RoutedEventArgs)
        If Pr IsNot Nothing AndAlso Pr.Status = GenIOProcess.PROCESS_STATE.ProcessRunning Then Pr.StatisticsEnabled = True
    End Sub

    Private Sub tabCounters_LostFocus(sender As Object, e As RoutedEventArgs)
        If Pr IsNot Nothing AndAlso Pr.Status = GenIOProcess.PROCESS_STATE.ProcessRunning Then Pr.StatisticsEnabled = False
    End Sub

    Private Sub wndMain_PreviewKeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyUp
        ' In AutomaticTest mode, Enter advances the test. Marking it handled stops the key from
        ' reaching other controls.
        If Pr IsNot Nothing AndAlso Pr.Mode = StatusProcess.STATUS_MODE.AutomaticTest AndAlso e.Key = Input.Key.Enter Then
            Pr.AutotestAdvance()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter toggles an address:port entry. If the text is new, UpdateIP adds it and the last list
    ''' item is selected as the new entry. If it already exists, the same call is logged as a
    ''' removal. Incomplete text that starts with a digit logs a format error, and other text is
    ''' ignored.
    ''' </summary>
    Private Sub txtAddIp_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then
            If Not txtAddIp.Text.Trim = "" AndAlso txtAddIp.MaskCompleted AndAlso txtAddIp.Text.Contains(":") Then
                If Not Connections.Availables.Contains(txtAddIp.Text) Then
                    Globals.Log.Info(My.Resources.GenIOMsg.LogIpAdd)
                    Connections.UpdateIP(txtAddIp.Text)
                    cmbPorts.SelectedIndex = Connections.Availables.Count - 1
                Else
                    Connections.UpdateIP(txtAddIp.Text)
                    Globals.Log.Info(My.Resources.GenIOMsg.LogIpRemoved)
                End If
                txtAddIp.Clear()
            Else
                If txtAddIp.Text.Length > 0 AndAlso IsNumeric(txtAddIp.Text(0)) Then Globals.Log.Error(My.Resources.GenIOMsg.LogIpBadFormat)
            End If
        End If
    End Sub
End Class
