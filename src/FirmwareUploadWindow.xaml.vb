Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports GenIOLib
Imports GenIOLib.Signer
Imports GenIOTerminal.UI
Imports Syncfusion.Windows.Tools.Controls

Partial Public Class FirmwareUploadWindow
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' RelayCommand asks CanSelectFile, so a file can be chosen only while the device is
    ''' disconnected.
    ''' </summary>
    Property CmdSelectFile As New RelayCommand(Of Object)(AddressOf DoSelectFile, AddressOf CanSelectFile)

    Property CmdUpload As New RelayCommand(Of Object)(AddressOf DoUpload, AddressOf CanUpload)

    Property CmdMultiUpload As New RelayCommand(Of Object)(AddressOf DoPartialUpload, AddressOf CanPartialUpload)

    ''' <summary>
    ''' The window owns this device and uses it for its uploads.
    ''' </summary>
    Dim Dev As GenIODevice = New GenIODevice
    Dim Sections As List(Of String) = New List(Of String)
    Dim UpdFrm As UploadFirmwareProcess

    ''' <summary>
    ''' Watches the chosen file so the size and time shown follow changes made on disk.
    ''' </summary>
    Dim Watcher As FileSystemWatcher
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
            NotifyPropertyChanged("FileName")
        End Set
    End Property
    Private _FileName As String

    Public Property FileSize As Integer?
        Get
            Return _FileSize
        End Get
        Set(value As Integer?)
            _FileSize = value.Value
            NotifyPropertyChanged("FileSize")
        End Set
    End Property
    Private _FileSize As Integer = 0

    Public Property FileTimeStamp As Date?
        Get
            Return _FileTimeStamp
        End Get
        Set(value As Date?)
            _FileTimeStamp = value
            NotifyPropertyChanged("FileTimeStamp")
        End Set
    End Property
    Private _FileTimeStamp As Date?

    Private Sub wndUploader_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        cmbPorts.ItemsSource = Connections.Availables
        Me.Title = $"Update Firmware {Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString}"
        ' Restores the saved port only if it is still in the list.
        If My.Settings.FirmPort <> "" AndAlso cmbPorts.Items.Contains(My.Settings.FirmPort) Then cmbPorts.SelectedItem = My.Settings.FirmPort

        ' Reopens the last file only when the setting asks for it and the file still exists.
        If My.Settings.RecoverLastFile Then
            If My.Settings.FirmFile <> "" AndAlso File.Exists(My.Settings.FirmFile) Then
                FileName = My.Settings.FirmFile
                Dim FI As New FileInfo(FileName)
                FileSize = FI.Length
                FileTimeStamp = FI.LastWriteTime
                SetWatcher()
            End If
        End If

        ' Set last, so the bindings read the restored file details.
        DataContext = Me
    End Sub

    Private Sub cmbPorts_DropDownOpened(sender As Object, e As EventArgs) Handles cmbPorts.DropDownOpened
        ' Rescans the ports each time the list opens, so a device plugged in after loading
        ' appears.
        Connections.UpdatePorts()
    End Sub

    Sub StartConnection()

        If cmbPorts.SelectedValue IsNot Nothing Then
            ' Propiedades Conexión
            SetCloudParameters(False)
            ' The port text chooses the link. "CLOUD M2M" goes to the cloud server, other text
            ' with a colon is host:port, "MQTT" uses the saved broker, and anything else is a
            ' serial port.
            If cmbPorts.SelectedValue.ToString.Contains(":") Or cmbPorts.SelectedValue.ToString = "CLOUD M2M" Then
                If cmbPorts.SelectedValue.ToString = "CLOUD M2M" Then
                    SetCloudParameters(True)
                    ' Without a saved client id, the cloud dialog opens first and blocks until it
                    ' closes.
                    If My.Settings.CloudClientId Is Nothing Then
                        Dim CloudDlg As New wndCloud
                        CloudDlg.ShowDialog()
                    End If
                    Dev.SetIpAndPort(My.Settings.CloudServerIp, 13000, My.Settings.CloudClientId)
                Else
                    Dim part() As String = cmbPorts.SelectedValue.ToString.Split(":")
                    Dev.SetIpAndPort(part(0), part(1), Nothing)
                End If
            ElseIf cmbPorts.SelectedValue.ToString = "MQTT" Then
                Dev.SetMqttIpAndPort(My.Settings.MQTTBroker, My.Settings.MQTTPort)
            Else
                ' The COM name is looked up from the list entry and the bauds from the saved
                ' setting.
                Dev.SetCommAndBauds(Connections.GetCOMFromAvailable(cmbPorts.SelectedValue), Connections.GetBauds(My.Settings.Bauds))
            End If
        Else
            ' With no port chosen, only an error is logged.
            Log.Error(My.Resources.GenIOMsg.LogCommPortNotDefined)
        End If

    End Sub

    Function CanSelectFile(Sender As Object) As Boolean
        Return Not Dev.IsConnected
    End Function

    Sub DoSelectFile(Sender As Object)

        Dim oFD As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog
        With oFD
            .Filter = "Firmware Files(*.bin)| *.bin"
            .ShowDialog()
            ' Cancelling the dialog leaves the name empty, so the current file stays.
            If .FileName <> "" AndAlso File.Exists(.FileName) Then
                FileName = .FileName
                Dim FI As New FileInfo(FileName)
                FileSize = FI.Length
                FileTimeStamp = FI.LastWriteTime
                ' Saved so the next session can reopen it when RecoverLastFile is set.
                My.Settings.FirmFile = FileName
                My.Settings.Save()
                SetWatcher()
            End If
        End With

    End Sub

    Function CanUpload(Sender As Object) As Boolean
        Return Not Dev.IsConnected AndAlso FileName IsNot Nothing
    End Function

    Sub DoUpload(Sender As Object)

        StartConnection()

        ' The process is built once and reused for every upload. Binding the progress controls and
        ' adding the handlers only here keeps them from being attached twice.
        If UpdFrm Is Nothing Then
            UpdFrm = New UploadFirmwareProcess(Dev)
            pgbProgress.DataContext = UpdFrm
            txtProgress.DataContext = UpdFrm
            AddHandler UpdFrm.OnProcessFinished, AddressOf UploaderProcessEnd
            AddHandler UpdFrm.OnMicroChanged, AddressOf MicroChanged
        End If
        ' Writes the whole image. DoPartialUpload sets this True to write only the Sections.txt
        ' ranges.
        UpdFrm.IsPartialTelecarga = False
        UpdFrm.SetFileName(FileName, FileSize)
        ' Every upload starts by reading the micro, and MicroChanged goes on with EnterProgMode.
        UpdFrm.State = UploadFirmwareProcess.FIRMWARE_STATES.ReadMicro
        UpdFrm.Start()

    End Sub

    Function CanPartialUpload(Sender As Object) As Boolean
        Return Not Dev.IsConnected AndAlso FileName IsNot Nothing
    End Function

    Sub DoPartialUpload(Sender As Object)

        StartConnection()

        If UpdFrm Is Nothing Then
            UpdFrm = New UploadFirmwareProcess(Dev)
            pgbProgress.DataContext = UpdFrm
            txtProgress.DataContext = UpdFrm
            AddHandler UpdFrm.OnProcessFinished, AddressOf UploaderProcessEnd
            AddHandler UpdFrm.OnMicroChanged, AddressOf MicroChanged
        End If
        ' Same chain as DoUpload, but the process writes only the ranges from Sections.txt.
        UpdFrm.IsPartialTelecarga = True
        UpdFrm.SetFileName(FileName, FileSize)
        UpdFrm.State = UploadFirmwareProcess.FIRMWARE_STATES.ReadMicro
        UpdFrm.Start()

    End Sub

    ''' <summary>
    ''' Runs after every run of the process, the ReadMicro run included.
    ''' </summary>
    Sub UploaderProcessEnd(Sender As Object)
        Dispatcher.Invoke(
            Sub()
                ' Re-evaluates the commands' CanExecute now that the run has ended.
                CommandManager.InvalidateRequerySuggested()
                ' A window closed during the run has dropped its process.
                If UpdFrm Is Nothing Then Return
                ' An admin may retry without the prog id, while other users only get a warning.
                ' SendProgId then stays False for later runs of this reused process.
                If UpdFrm.IsBadProgId Then
                    UpdFrm.IsBadProgId = False
                    Log.Error(My.Resources.GenIOMsg.LogFirmBadId)
                    If GenIOUser.ActiveUser.Level = GenIOUser.USER_LEVELS.Admin Then
                        If MessageBox.Show(My.Resources.GenIOMsg.FirmBadId, "Uploader", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                            UpdFrm.SendProgId = False
                            UpdFrm.State = UploadFirmwareProcess.FIRMWARE_STATES.EnterProgMode
                            UpdFrm.Start()
                        End If
                    Else
                        MessageBox.Show(My.Resources.GenIOMsg.FirmBadId, "Uploader", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                End If
                ' Only a completed upload leaves a reset message, because Work clears it at the
                ' start of each run.
                If UpdFrm.ResetMessage <> "" Then
                    MessageBox.Show(UpdFrm.ResetMessage, "GenIO", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End Sub)
    End Sub

    Sub MicroChanged(Sender As Object, TargetMicro As Signer.ARQUITECTURES)
        Dispatcher.Invoke(
            Sub()
                ' Returns if the window closed before the event arrived.
                If UpdFrm Is Nothing Then Return
                If TargetMicro = Signer.ARQUITECTURES.MICRO_UNKNOWN Then
                    MessageBox.Show(My.Resources.GenIOMsg.ProcessorUnknown, "GenIO", MessageBoxButton.OK, MessageBoxImage.Stop)
                Else
                    Dim Ext As String = Signer.TargetExtension(TargetMicro)
                    ' Same folder and name with the micro's extension: app.bin becomes app.sbin
                    ' for an STM32H7.
                    Dim TargetFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), $"{IO.Path.GetFileNameWithoutExtension(FileName)}{Ext}")
                    If ValidateFirmware(TargetMicro, TargetFile) Then
                        ' The window then shows the file actually sent.
                        FileName = TargetFile
                        ' The second run enters programming mode and writes the image.
                        UpdFrm.State = UploadFirmwareProcess.FIRMWARE_STATES.EnterProgMode
                        UpdFrm.Start()
                    End If
                End If
            End Sub)
    End Sub

    Function ValidateFirmware(Micro As Signer.ARQUITECTURES, TargetFile As String)
        If Not File.Exists(TargetFile) Then
            MessageBox.Show(String.Format(My.Resources.GenIOMsg.ProcessorFileMissing, TargetFile, Micro.ToString), "GenIO", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        ' Only a non-.bin file carries a signature to check. ToUpper makes the comparison ignore
        ' case.
        If Path.GetExtension(TargetFile).ToUpper <> ".BIN" Then
            ' The hash covers the app type and micro bytes, so a file signed for another micro
            ' fails here.
            Dim err = ValidateSignature(Signer.APP_TYPES.APP, Micro, TargetFile)
            If err <> Signer.ERRORES.SIN_ERROR Then
                MessageBox.Show(My.Resources.GenIOMsg.SignatureError, "GenIO", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If
        End If
        Return True
    End Function

    Private Sub NotifyPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private Sub cmbPorts_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles cmbPorts.SelectionChanged
        My.Settings.FirmPort = cmbPorts.SelectedItem
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Replaces any earlier watcher so that only the current file is watched.
    ''' </summary>
    Sub SetWatcher()
        If Watcher IsNot Nothing Then
            RemoveHandler Watcher.Changed, AddressOf FileChanged
            Watcher.Dispose()
        End If
        Watcher = New FileSystemWatcher
        Watcher.Path = Path.GetDirectoryName(FileName)
        Watcher.Filter = Path.GetFileName(FileName)
        Watcher.NotifyFilter = NotifyFilters.LastWrite Or NotifyFilters.Size Or NotifyFilters.FileName
        AddHandler Watcher.Changed, AddressOf FileChanged
        Watcher.EnableRaisingEvents = True
    End Sub

    Sub FileChanged(Sender As Object, e As FileSystemEventArgs)
        ' Raised by the watcher when the file changes. It re-reads the size and time and saves the
        ' file as the last one used.
        Dim FI As New FileInfo(FileName)
        FileSize = FI.Length
        FileTimeStamp = FI.LastWriteTime
        My.Settings.FirmFile = FileName
        My.Settings.Save()
    End Sub

    Private Sub wndUploader_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Dropping the process makes UploaderProcessEnd and MicroChanged calls that arrive later
        ' return early.
        UpdFrm = Nothing
        Watcher?.Dispose()
    End Sub
End Class
