' The window loads a parameter profile and builds one editor per parameter, grouped into category
' tabs. It then moves the parameter values between a device and three file formats: encrypted
' .gsuo text, raw .bin, and a C header. LoadParameters rebuilds Dev and its parameter list and
' drops the old Pars. It then calls StartConnection, which sets Dev's transport from the selected
' port entry and creates the ParametersProcess that reads or writes the device. ParsProcessEnd
' handles that process's completion. Every reader and writer walks Dev.Parameters in ascending
' Index order, so that order and the per-type byte sizes counted into ProfileLength must agree
' across all formats.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GenIOLib
Imports GenIOTerminal
Imports GenIOTerminal.UI
Imports Microsoft.Win32
Imports Syncfusion.Windows.Tools.Controls

''' <summary>
''' Interaction logic for wndParameters.xaml
''' </summary>
Public Class wndParameters

    ''' <summary>
    ''' Created fresh on each profile load; its Parameters list is the single source that every file
    ''' reader, file writer and the editors share.
    ''' </summary>
    Private Dev As GenIODevice
    ''' <summary>
    ''' Created lazily by StartConnection and bound to the current Dev and ProfileLength.
    ''' LoadParameters discards it so the next StartConnection builds one for the new profile.
    ''' </summary>
    Private Pars As ParametersProcess
    ''' <summary>
    ''' Each command pairs a Do action with a Can predicate. WPF re-queries the predicates, and
    ''' ParsProcessEnd forces a requery when a device transfer finishes.
    ''' </summary>
    Public Property CmdUpload As New RelayCommand(Of Object)(AddressOf DoUpload, AddressOf CanUpload)
    Public Property CmdDownload As New RelayCommand(Of Object)(AddressOf DoDownload, AddressOf CanDownload)
    Public Property CmdSelectProfile As New RelayCommand(Of Object)(AddressOf DoSelectProfile, AddressOf CanSelectProfile)
    Public Property CmdClear As New RelayCommand(Of Object)(AddressOf DoClear, AddressOf CanClear)
    Public Property CmdOpenGSU As New RelayCommand(Of Object)(AddressOf DoOpenGSU, AddressOf CanOpenGSU)
    Public Property CmdSaveGSU As New RelayCommand(Of Object)(AddressOf DoSaveGSU, AddressOf CanSaveGSU)
    Public Property CmdOpenBIN As New RelayCommand(Of Object)(AddressOf DoOpenBIN, AddressOf CanOpenBIN)
    Public Property CmdSaveBIN As New RelayCommand(Of Object)(AddressOf DoSaveBIN, AddressOf CanSaveBIN)
    Public Property CmdCreateHeader As New RelayCommand(Of Object)(AddressOf DoCreateHeader, AddressOf CanCreateHeader)
    ''' <summary>
    ''' Becomes True only as the last step of a successful LoadParameters, and is reset to False
    ''' when a load fails. Most Can predicates depend on it.
    ''' </summary>
    Private Property HasProfile As Boolean = False
    ''' <summary>
    ''' Byte size of all parameter data: 1 per BYTE/SByte, 2 per 16-bit value, 4 per 32-bit or
    ''' FLOAT, and MaxLength per TEXT. For example, B, S, F and a 10-char T give 1+2+4+10 = 17.
    ''' </summary>
    Private Property ProfileLength As Integer
    Private Sub wndParameters_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Makes the window its own binding source, so XAML bindings to the Cmd properties resolve
        ' here.
        DataContext = Me
        cmbPorts.ItemsSource = Connections.Availables
        ' Restores the port chosen last time if it is still in the available list; otherwise it
        ' falls back to the first entry.
        If Not My.Settings.ParsPort = "" Then
            If cmbPorts.Items.Contains(My.Settings.ParsPort) Then
                cmbPorts.SelectedItem = My.Settings.ParsPort
            Else
                cmbPorts.SelectedIndex = 0
            End If
        Else
            cmbPorts.SelectedIndex = 0
        End If
        ' Offers to reopen the last profile only when a path is stored and the file still exists.
        If My.Settings.ParameterFile <> "" AndAlso File.Exists(My.Settings.ParameterFile) Then
            If MessageBox.Show(String.Format(My.Resources.GenIOMsg.parLoadLastProfile + vbCrLf + "{0}", My.Settings.ParameterFile), "GenIO", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                LoadParameters(My.Settings.ParameterFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads a profile text file: header lines up to one containing "#P#", then "*Name" lines that
    ''' open a tab and comma-separated parameter lines. Parsing stops at the next line starting with
    ''' "#" or at end of file. Any exception aborts the load and leaves HasProfile False.
    ''' </summary>
    Public Sub LoadParameters(ByVal FileName As String)
        Dim reader As StreamReader = Nothing
        Dim stl As String
        Dim WrapPan As WrapPanel
        Try
            ' The wait cursor is put back to Arrow on both the success path and the failure path.
            Mouse.SetCursor(Cursors.Wait)
            reader = New StreamReader(FileName, Encoding.UTF8)
            WrapPan = Nothing
            ' A new device starts with an empty parameter list, so parameters from an earlier
            ' profile do not mix with the new ones.
            Dev = New GenIODevice()
            If Not Pars Is Nothing Then
                ' Detaching the handler keeps the old process from calling ParsProcessEnd.
                ' Clearing Pars makes StartConnection build a new process for the new Dev.
                RemoveHandler Pars.OnProcessFinished, AddressOf ParsProcessEnd
                Pars = Nothing
            End If

            'locate start of tests
            stl = reader.ReadLine
            ' If no line contains the marker, ReadLine eventually returns Nothing and Contains
            ' throws, which sends control to the Catch block.
            While (Not stl.Contains("#P#"))
                stl = reader.ReadLine
            End While
            tbcCategories.Items.Clear()
            ProfileLength = 0
            Do While (Not reader.EndOfStream)
                stl = reader.ReadLine
                ' A later line starting with "#" ends the parameter section. Empty lines are
                ' skipped.
                If stl = "" Then Continue Do
                If stl(0) = "#" Then
                    Exit Do
                End If
                With tbcCategories
                    ' A category line builds a tab holding a horizontally scrolling, vertically
                    ' wrapping panel. Parameter lines that follow are added to this panel until
                    ' the next category.
                    If stl(0) = "*" Then
                        Dim tst As New TabItemExt()
                        Dim svCat As New ScrollViewer()
                        Dim wpCat As New WrapPanel
                        With wpCat
                            .Orientation = Orientation.Vertical
                        End With
                        WrapPan = wpCat
                        With svCat
                            .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
                            .VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
                            .Content = wpCat
                        End With
                        tst.Content = svCat
                        ' The tab title is the text after the asterisk in upper case; for example
                        ' "*Motor" becomes "MOTOR".
                        tst.Header = stl.Substring(1).ToUpper()
                        tbcCategories.Items.Add(tst)
                    Else
                        ' Parameter lines that appear before the first category line are ignored.
                        If Not WrapPan Is Nothing Then
                            Dim par = New GenIOParameter()
                            Dev.Parameters.Add(par)
                            ' Numeric lines are Description,Type,Min,Max,Index; for example
                            ' "Speed,S,0,3000,5" gives a UINT16 ranging 0..3000 at Index 5 and
                            ' adds 2 bytes. An unrecognised type letter still adds the parameter,
                            ' with only its Description set, and leaves ProfileLength unchanged.
                            Dim parts = stl.Split(","c)
                            par.Description = parts(0)
                            Select Case parts(1)
                                Case "B"
                                    par.DataType = GenIOParameter.DATA_TYPES.BYTE
                                    par.MinValue = parts(2)
                                    par.MaxValue = parts(3)
                                    par.Index = parts(4)
                                    ProfileLength += 1
                                Case "S"
                                    par.DataType = GenIOParameter.DATA_TYPES.UINT16
                                    par.MinValue = parts(2)
                                    par.MaxValue = parts(3)
                                    par.Index = parts(4)
                                    ProfileLength += 2
                                Case "L"
                                    par.DataType = GenIOParameter.DATA_TYPES.UINT32
                                    par.MinValue = parts(2)
                                    par.MaxValue = parts(3)
                                    par.Index = parts(4)
                                    ProfileLength += 4
                                Case "b"
                                    par.DataType = GenIOParameter.DATA_TYPES.SByte
                                    par.MinValue = parts(2)
                                    par.MaxValue = parts(3)
                                    par.Index = parts(4)
                                    ProfileLength += 1
                                Case "s"
                                    par.DataType = GenIOParameter.DATA_TYPES.INT16
                                    par.MinValue = parts(2)
                                    par.MaxValue = parts(3)
                                    par.Index = parts(4)
                                    ProfileLength += 2
                                Case "l"
                                    par.DataType = GenIOParameter.DATA_TYPES.INT32
                                    par.MinValue = parts(2)
                                    par.MaxValue = parts(3)
                                    par.Index = parts(4)
                                    ProfileLength += 4
                                Case "F"
                                    par.DataType = GenIOParameter.DATA_TYPES.FLOAT
                                    par.MinValue = parts(2)
                                    par.MaxValue = parts(3)
                                    par.Index = parts(4)
                                    ProfileLength += 4
                                Case "T"
                                    par.DataType = GenIOParameter.DATA_TYPES.TEXT
                                    ' Text lines are Description,T,MaxLength,Index, so Index comes
                                    ' from the fourth field instead of the fifth, and there is no
                                    ' numeric range.
                                    par.MinValue = 0
                                    par.MaxValue = 0
                                    par.Index = parts(3)
                                    par.MaxLength = parts(2)
                                    ' A text parameter occupies exactly MaxLength bytes; for
                                    ' example "Name,T,16,20" adds 16.
                                    ProfileLength += par.MaxLength
                            End Select
                            ' The editor is bound to its parameter through DataContext;
                            ' OnParameterLostFocus reads the parameter back from there.
                            Dim wig = New ParameterEditor() With {
                                    .MinWidth = 450,
                                    .Margin = New Thickness(2),
                                    .DataContext = par
                                }
                            ' Users at operator level can see the values but not edit them.
                            If GenIOUser.ActiveUser.Level = GenIOUser.USER_LEVELS.OPERATOR Then
                                wig.IsReadOnly = True
                            End If
                            WrapPan.Children.Add(wig)
                            AddHandler wig.LostFocus, AddressOf Me.OnParameterLostFocus
                        End If

                    End If
                End With
            Loop
            ' The reader is closed before connecting, so the profile file is released once parsing
            ' ends.
            reader.Close()
            If tbcCategories.HasItems Then
                tbcCategories.SelectedIndex = 0
            End If
            Log.Info(My.Resources.GenIOMsg.LogParProfileLoaded)
            ' Runs after parsing so that ProfileLength is final when StartConnection chooses the
            ' protocol.
            StartConnection()
            ' Set after everything else, so an exception at any earlier step leaves HasProfile
            ' False.
            HasProfile = True
            Mouse.SetCursor(Cursors.Arrow)
        Catch ex As Exception
            ' A failed load leaves no usable profile, whatever was loaded before it.
            HasProfile = False
            reader?.Close()
            Mouse.SetCursor(Cursors.Arrow)
            Log.Error(My.Resources.GenIOMsg.LogLoadParsFailed, ex.Message)
        End Try

    End Sub

    Private Sub cmbPorts_DropDownOpened(sender As Object, e As EventArgs) Handles cmbPorts.DropDownOpened
        ' The port list is refreshed every time the drop-down opens, so newly attached ports
        ' appear.
        Connections.UpdatePorts()
    End Sub

    Function CanUpload(sender As Object) As Boolean
        ' Upload needs a loaded profile, values that came from a file or the device (HasReceived),
        ' and a device that is not connected.
        Return HasProfile AndAlso Not Pars Is Nothing AndAlso Pars.HasReceived AndAlso Not Dev Is Nothing AndAlso Not Dev.IsConnected
    End Function

    Sub DoUpload(sender As Object)
        ' Re-applies the current port selection to Dev before the transfer; the existing Pars is
        ' kept.
        StartConnection()
        ' Stamps the values as "user#dd/MM/yy HH:mm:ss" before sending them.
        Dev.ParametersInfo = GenIOUser.ActiveUser.Name & "#" & DateTime.Now.ToString("dd/MM/yy HH:mm:ss")
        Pars.Operation = ParametersProcess.OPERATIONS.WRITE
        ' Only network entries of the form "host:port" set AwaitWriteOnDevice.
        If cmbPorts.SelectedValue IsNot Nothing AndAlso cmbPorts.SelectedValue.ToString.Contains(":") Then
            Pars.AwaitWriteOnDevice = True
        End If
        ' Start begins the transfer; its end is reported through OnProcessFinished to
        ' ParsProcessEnd.
        Pars.Start()
    End Sub

    Function CanDownload(sender As Object) As Boolean
        Return HasProfile And Not Dev Is Nothing AndAlso Not Dev.IsConnected
    End Function

    Sub DoDownload(sender As Object)
        StartConnection()
        ' Download reads the values from the device into Dev's parameters.
        Pars.Operation = ParametersProcess.OPERATIONS.READ
        Pars.Start()
    End Sub

    Function CanSelectProfile(sender As Object) As Boolean
        Return True
    End Function

    Sub DoClear(sender As Object)
        ' Calls Clear on every parameter of the current profile.
        For Each p In Dev.Parameters.OrderBy(Function(ByVal q As GenIOParameter) q.Index)
            p.Clear()
        Next
    End Sub

    Function CanClear(sender As Object) As Boolean
        Return HasProfile
    End Function

    Sub DoSelectProfile(sender As Object)
        Dim ofdDialog As OpenFileDialog
        ofdDialog = New OpenFileDialog()
        With ofdDialog
            ' Profiles are .dat files, searched first in the Boards folder under the application
            ' folder.
            .Filter = "Parameters Files(*.dat)| *.dat"
            .InitialDirectory = GenIOLib.Globals.AppFolder & "Boards"
            .ShowDialog()
            ' A cancelled dialog leaves FileName empty, so nothing is loaded.
            If .FileName <> "" Then
                LoadParameters(.FileName)
                ' LoadParameters catches its own errors; the path is stored only when it loaded.
                If HasProfile Then
                    My.Settings.ParameterFile = .FileName
                    My.Settings.Save()
                End If
            End If
        End With

    End Sub

    Function CanOpenGSU(sender As Object) As Boolean
        Return HasProfile
    End Function

    ''' <summary>
    ''' A .gsuo file is decrypted into a sibling file named with an extra "c". The first line of
    ''' that file is ParametersInfo, followed by one line per parameter in ascending Index order.
    ''' </summary>
    Sub DoOpenGSU(sender As Object)
        Dim ofdDialog As OpenFileDialog
        ofdDialog = New OpenFileDialog()
        With ofdDialog
            .Filter = "Parameters Files(*.gsuo)| *.gsuo"
            .ShowDialog()
            If .FileName <> "" Then
                'decrypt parameters file
                GenIOLib.Crypter.DecryptFile(.FileName, .FileName & "c", "FILE_PASSWORD_PLACEHOLDER")

                Dim scr As New FileStream(.FileName & "c", FileMode.Open)
                Dim srdr As New StreamReader(scr)
                Dev.ParametersInfo = srdr.ReadLine
                Dim loaded As Boolean = True
                ' Lines are matched by position only: the Nth value line goes to the Nth parameter
                ' by Index. A file saved under a different profile is therefore misaligned.
                For Each p In Dev.Parameters.OrderBy(Function(ByVal q As GenIOParameter) q.Index)
                    Dim stl As String = srdr.ReadLine
                    Try
                        Select Case p.DataType
                            Case GenIOParameter.DATA_TYPES.SByte
                                ' An empty line leaves a numeric value unchanged. If the file runs
                                ' out, ReadLine returns Nothing, which VB compares equal to "", so
                                ' numeric values also stay unchanged while a text value is set to
                                ' Nothing.
                                If stl <> "" Then
                                    p.Value = CSByte(stl)
                                End If
                            Case GenIOParameter.DATA_TYPES.BYTE
                                If stl <> "" Then
                                    p.Value = CByte(stl)
                                End If
                            Case GenIOParameter.DATA_TYPES.UINT16
                                If stl <> "" Then
                                    p.Value = CUShort(stl)
                                End If
                            Case GenIOParameter.DATA_TYPES.UINT32
                                If stl <> "" Then
                                    p.Value = CUInt(stl)
                                End If
                            Case GenIOParameter.DATA_TYPES.FLOAT
                                If stl <> "" Then
                                    ' Floats are stored as integers scaled by 10000, so "12345"
                                    ' becomes 1.2345. This is the inverse of the scaling in
                                    ' DoSaveGSU.
                                    p.Value = CSng(stl) / 10000
                                End If
                            Case GenIOParameter.DATA_TYPES.TEXT
                                p.Value = stl
                            Case GenIOParameter.DATA_TYPES.INT16
                                If stl <> "" Then
                                    p.Value = CShort(stl)
                                End If
                            Case GenIOParameter.DATA_TYPES.INT32
                                If stl <> "" Then
                                    p.Value = CInt(stl)
                                End If
                        End Select
                    Catch ex As Exception
                        Log.Info($"Error in parameter {p.Description}. Cause: {ex.Message}")
                        Log.Info(ex)
                        MessageBox.Show($"Error in parameter {p.Description}. Cause: {ex.Message}" + "Loading process will be aborted.", "GenIO", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        loaded = False
                        Exit For
                    End Try
                Next
                srdr.Close()
                ' The decrypted plain-text copy is removed once it has been read.
                File.Delete(.FileName & "c")
                ' An aborted load leaves values that are not to be uploaded.
                If loaded Then Log.Info(My.Resources.GenIOMsg.LogParLoadedSuccessful)
                ' HasReceived becomes True only when every line converted, which gates uploading.
                Pars.HasReceived = loaded
            End If
        End With
    End Sub

    Function CanSaveGSU(sender As Object) As Boolean
        Return HasProfile And GenIOUser.ActiveUser.Level
    End Function

    ''' <summary>
    ''' Writes the same line layout that DoOpenGSU reads, to the chosen path in plain text, and then
    ''' replaces that file with its encrypted form.
    ''' </summary>
    Sub DoSaveGSU(sender As Object)
        Dim sfdDialog As SaveFileDialog
        sfdDialog = New SaveFileDialog()
        With sfdDialog
            .Filter = "Parameters Files(*.gsuo)| *.gsuo"
            .ShowDialog()
            If .FileName <> "" Then
                Dim scr = New FileStream(.FileName, FileMode.Create)
                Dim swr As New StreamWriter(scr)
                Dev.ParametersInfo = GenIOUser.ActiveUser.Name & "#" & DateTime.Now.ToString("dd/MM/yy HH:mm:ss")
                swr.WriteLine(Dev.ParametersInfo)
                For Each p In Dev.Parameters.OrderBy(Function(ByVal q As GenIOParameter) q.Index)
                    Select Case p.DataType
                        Case GenIOParameter.DATA_TYPES.FLOAT
                            ' Multiplies by 10000 so DoOpenGSU's division by 10000 restores the
                            ' value; for example 1.2345 is written as 12345.
                            swr.WriteLine(p.Value * 10000)
                        Case Else
                            swr.WriteLine(p.Value)
                    End Select
                Next
                swr.Close()
                Log.Info(My.Resources.GenIOMsg.LogParSavedSuccessful)
                ' Values just saved count as available for upload.
                Pars.HasReceived = True
                'encrypt parameters file
                GenIOLib.Crypter.EncryptFile(.FileName, .FileName & "c", "FILE_PASSWORD_PLACEHOLDER")
                File.Copy(.FileName & "c", .FileName, True)
                File.Delete(.FileName & "c")
            End If
        End With
    End Sub

    Function CanOpenBIN(sender As Object) As Boolean
        Return HasProfile
    End Function

    ''' <summary>
    ''' A .bin file holds 30 bytes of ParametersInfo text followed by the parameter values packed in
    ''' Index order, with no separators. For example, a BYTE followed by a UINT16 occupy offset 30
    ''' and offsets 31–32.
    ''' </summary>
    Sub DoOpenBIN(sender As Object)
        Dim ofdDialog As OpenFileDialog
        ofdDialog = New OpenFileDialog()
        With ofdDialog
            .Filter = "Parameters Files(*.bin)| *.bin"
            .InitialDirectory = GenIOLib.Globals.AppFolder & "Parameters"
            .ShowDialog()
            If .FileName <> "" Then
                Dim scr As New FileStream(.FileName, FileMode.Open)
                Dim sbr As New BinaryReader(scr)
                Dim fi As New FileInfo(.FileName)
                ' The buffer is sized to the whole file; with fi.Length = 50 the upper bound is
                ' 49, giving 50 bytes.
                Dim buff(fi.Length - 1) As Byte
                sbr.Read(buff, 0, fi.Length)
                sbr.Close()
                Dim bytesList = buff.ToList
                ' The first 30 bytes are the info stamp written by DoSaveBIN.
                Dev.ParametersInfo = ParametersEvaluator.GetText(bytesList, 0, 30)
                Dim index = 30
                ' The offset advances by each type's size, matching the sizes LoadParameters
                ' counted into ProfileLength.
                For Each p In Dev.Parameters.OrderBy(Function(ByVal q As GenIOParameter) q.Index)
                    Select Case p.DataType
                        Case GenIOParameter.DATA_TYPES.SByte
                            p.Value = ParametersEvaluator.GetSByte(bytesList, index)
                            index += 1
                        Case GenIOParameter.DATA_TYPES.BYTE
                            p.Value = ParametersEvaluator.GetByte(bytesList, index)
                            index += 1
                        Case GenIOParameter.DATA_TYPES.UINT16
                            p.Value = ParametersEvaluator.GetUInt16(bytesList, index)
                            index += 2
                        Case GenIOParameter.DATA_TYPES.UINT32
                            p.Value = ParametersEvaluator.GetUint32(bytesList, index)
                            index += 4
                        Case GenIOParameter.DATA_TYPES.INT16
                            p.Value = ParametersEvaluator.GetInt16(bytesList, index)
                            index += 2
                        Case GenIOParameter.DATA_TYPES.INT32
                            p.Value = ParametersEvaluator.GetInt32(bytesList, index)
                            index += 4
                        Case GenIOParameter.DATA_TYPES.FLOAT
                            p.Value = ParametersEvaluator.GetFloat(bytesList, index)
                            index += 4
                        Case GenIOParameter.DATA_TYPES.TEXT
                            p.Value = ParametersEvaluator.GetText(bytesList, index, p.MaxLength)
                            index += p.MaxLength
                    End Select
                Next
                Log.Info(My.Resources.GenIOMsg.LogParLoadedSuccessful)
                ' A loaded binary file makes the values available for upload.
                Pars.HasReceived = True
            End If
        End With
    End Sub

    Function CanSaveBIN(sender As Object) As Boolean
        Return HasProfile And GenIOUser.ActiveUser.Level
    End Function

    ''' <summary>
    ''' Writes the layout DoOpenBIN reads: a 30-byte stamp, then each parameter's bytes in Index
    ''' order.
    ''' </summary>
    Sub DoSaveBIN(sender As Object)
        Dim sfdDialog As SaveFileDialog
        sfdDialog = New SaveFileDialog()
        With sfdDialog
            .Filter = "Parameters Binary Files(*.bin)| *.bin"
            .InitialDirectory = GenIOLib.Globals.AppFolder & "Parameters"
            .ShowDialog()
            If .FileName <> "" Then
                Dim scr As New FileStream(.FileName, FileMode.Create)
                Dim sbw As New BinaryWriter(scr)
                Dim bytesList As New List(Of Byte)
                Dev.ParametersInfo = GenIOUser.ActiveUser.Name & "#" & DateTime.Now.ToString("dd/MM/yy HH:mm:ss")
                ' The stamp is padded with NUL characters and written as exactly 30 bytes, so
                ' parameter data always starts at offset 30.
                ParametersEvaluator.SetText(Dev.ParametersInfo.PadRight(30, vbNullChar), 30, bytesList)
                For Each p In Dev.Parameters.OrderBy(Function(ByVal q As GenIOParameter) q.Index)
                    Select Case p.DataType
                        Case GenIOParameter.DATA_TYPES.SByte
                            ParametersEvaluator.SetSByte(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.BYTE
                            ParametersEvaluator.SetByte(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.UINT16
                            ParametersEvaluator.SetUInt16(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.UINT32
                            ParametersEvaluator.SetUInt32(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.INT16
                            ParametersEvaluator.SetInt16(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.INT32
                            ParametersEvaluator.SetInt32(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.FLOAT
                            ParametersEvaluator.SetFloat(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.TEXT
                            ParametersEvaluator.SetText(p.Value, p.MaxLength, bytesList)
                    End Select
                Next
                ' When every parameter has a known type, the file is 30 + ProfileLength bytes
                ' long.
                sbw.Write(bytesList.ToArray(), 0, bytesList.Count)
                sbw.Close()
                Log.Info(My.Resources.GenIOMsg.LogParSavedSuccessful)
            End If
        End With
    End Sub

    Function CanCreateHeader(sender As Object) As Boolean
        Return HasProfile And GenIOUser.ActiveUser.Level
    End Function

    ''' <summary>
    ''' Produces the same packed parameter bytes as DoSaveBIN, but without the 30-byte stamp, as a C
    ''' array named DefaultPars.
    ''' </summary>
    Sub DoCreateHeader(sender As Object)
        Dim sfdDialog As SaveFileDialog
        sfdDialog = New SaveFileDialog()
        With sfdDialog
            .Filter = "Parameters Binary Files(*.h)| *.h"
            .InitialDirectory = GenIOLib.Globals.AppFolder & "Parameters"
            .ShowDialog()
            If .FileName <> "" Then
                Dim scr As New FileStream(.FileName, FileMode.Create)
                Dim swr As New StreamWriter(scr)
                Dim bytesList As New List(Of Byte)
                For Each p In Dev.Parameters.OrderBy(Function(ByVal q As GenIOParameter) q.Index)
                    Select Case p.DataType
                        Case GenIOParameter.DATA_TYPES.SByte
                            ParametersEvaluator.SetSByte(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.BYTE
                            ParametersEvaluator.SetByte(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.UINT16
                            ParametersEvaluator.SetUInt16(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.UINT32
                            ParametersEvaluator.SetUInt32(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.INT16
                            ParametersEvaluator.SetInt16(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.INT32
                            ParametersEvaluator.SetInt32(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.FLOAT
                            ParametersEvaluator.SetFloat(p.Value, bytesList)
                        Case GenIOParameter.DATA_TYPES.TEXT
                            ParametersEvaluator.SetText(p.Value, p.MaxLength, bytesList)
                    End Select
                Next
                swr.WriteLine("char DefaultPars[]={")
                For i = 0 To bytesList.Count - 1
                    If i < bytesList.Count - 1 Then
                        ' Each byte is written as upper-case hex padded to two digits; for example
                        ' 10 becomes "0x0A,". The last byte gets no trailing comma.
                        swr.Write("0x" & Hex(bytesList(i)).PadLeft(2, "0"c) & ",")
                    Else
                        swr.Write("0x" & Hex(bytesList(i)).PadLeft(2, "0"c))
                    End If
                    ' Breaks the line after every 16th byte (i = 15, 31, …). With 20 bytes there
                    ' is one line of 16, then 4 bytes followed directly by "};".
                    If i > 0 And (i + 1) Mod 16 = 0 Then
                        swr.WriteLine("")
                    End If
                Next
                swr.WriteLine("};")
                swr.Close()
                Log.Info(My.Resources.GenIOMsg.LogParSavedSuccessful)
            End If
        End With
    End Sub

    Private Sub cmbPorts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbPorts.SelectionChanged
        ' Persists the choice at once, including the selection made while the window loads.
        My.Settings.ParsPort = cmbPorts.SelectedItem
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Configures Dev's transport from the selected entry. "CLOUD M2M" and "host:port" entries use
    ''' IP, "MQTT" uses the broker settings, and anything else is treated as a serial port. With no
    ''' selection, a process is created and an error is logged.
    ''' </summary>
    Public Sub StartConnection()
        If cmbPorts.SelectedValue Is Nothing Then
            Pars = New ParametersProcess(Dev, GenIODevice.PROTOCOL_TYPES.GENIO_PARS)
            Log.Error(My.Resources.GenIOMsg.LogCommPortNotDefined)
        Else
            ' The cloud flag is cleared before every setup and set only for the cloud entry.
            GenIOLib.Globals.SetCloudParameters(False)
            If cmbPorts.SelectedValue.ToString.Contains(":") Or cmbPorts.SelectedValue.ToString = "CLOUD M2M" Then
                If cmbPorts.SelectedValue.ToString = "CLOUD M2M" Then
                    GenIOLib.Globals.SetCloudParameters(True)
                    ' Without a stored client id, the cloud setup window is shown first, and the
                    ' device takes the id that it stored.
                    If My.Settings.CloudClientId Is Nothing Then
                        Dim wnd As New wndCloud
                        wnd.ShowDialog()
                    End If
                    ' The cloud connection uses the stored server address on fixed port 13000 and
                    ' the stored client id.
                    Dev.SetIpAndPort(My.Settings.CloudServerIp, 13000, My.Settings.CloudClientId)
                Else
                    ' An entry such as "name:5000" gives host "name" and port "5000".
                    Dim connStr = cmbPorts.SelectedValue.ToString.Split(":")
                    Dev.SetIpAndPort(connStr(0), connStr(1), Nothing)
                End If
            ElseIf cmbPorts.SelectedValue.ToString = "MQTT" Then
                Dev.SetMqttIpAndPort(My.Settings.MQTTBroker, My.Settings.MQTTPort)
            Else
                ' A serial entry is mapped to its COM port, using the baud rate from the settings.
                Dev.SetCommAndBauds(Connections.GetCOMFromAvailable(cmbPorts.SelectedValue), Connections.GetBauds(My.Settings.Bauds))
            End If
            ' The process is created once per profile; later calls only reconfigure Dev's
            ' transport.
            If Pars Is Nothing Then
                ' The 30-byte stamp plus the data decide the protocol: ProfileLength 214 gives 244
                ' and uses GENIO_PARS, while 215 gives 245 and uses GENIO_PARSB.
                If ProfileLength + 30 <= 244 Then
                    Pars = New ParametersProcess(Dev, GenIODevice.PROTOCOL_TYPES.GENIO_PARS)
                Else
                    Pars = New ParametersProcess(Dev, GenIODevice.PROTOCOL_TYPES.GENIO_PARSB)
                End If
                Pars.ProfileLength = ProfileLength
                AddHandler Pars.OnProcessFinished, AddressOf ParsProcessEnd
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called when the process finishes. The work is marshalled to the window's Dispatcher because
    ''' WPF elements and Title can only be changed on the UI thread.
    ''' </summary>
    Public Sub ParsProcessEnd(Sender As Object)
        Me.Dispatcher.Invoke(Sub()
                                 ' Re-evaluates the Can predicates, since HasReceived and the
                                 ' connection state may have changed.
                                 CommandManager.InvalidateRequerySuggested()
                                 If Not Dev Is Nothing AndAlso Not Dev.ParametersInfo Is Nothing Then
                                     ' Shows the stamp of the values now held, for example the
                                     ' user and time of the last save.
                                     Title = My.Resources.GenIOMsg.menParameters + " (" & Dev.ParametersInfo & ")"
                                 End If
                                 ' Collects all reported errors into one message, one per line.
                                 If Pars.ErrorList.Count > 0 Then
                                     Dim msg As String = ""
                                     For Each stl In Pars.ErrorList
                                         msg &= stl & vbCrLf
                                     Next
                                     MessageBox.Show(msg, "Errors", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                 End If
                             End Sub)
    End Sub

    ''' <summary>
    ''' Hands the focus change to the parameter bound to the editor that lost focus.
    ''' </summary>
    Private Sub OnParameterLostFocus(sender As Object, e As RoutedEventArgs)
        Dim wig = CType(sender, ParameterEditor)
        Dim par = CType(wig.DataContext, GenIOParameter)
        par.OnLostFocus()
    End Sub
End Class
