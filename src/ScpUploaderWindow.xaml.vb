Imports System.IO
Imports GenIOTerminal.UI
Imports Renci.SshNet

''' <summary>Sends a file to a remote folder of a host over SCP.</summary>
Public Class ScpUploaderWindow
    ''' <summary>
    ''' Property initializers run before the constructor body; the delegates only reference the
    ''' methods, so no control is touched yet.
    ''' </summary>
    Property CmdSelectFile As New RelayCommand(Of Object)(AddressOf DoSelectFile)
    Property CmdUpload As New RelayCommand(Of Object)(AddressOf DoUpload, AddressOf CanUpload)

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

    Sub DoSelectFile(Sender As Object)
        Dim oFD As New Microsoft.Win32.OpenFileDialog
        If oFD.ShowDialog() = True Then txtFile.Text = oFD.FileName
    End Sub

    Function CanUpload(Sender As Object) As Boolean
        ' Evaluated on each WPF requery. File.Exists is False for an empty or malformed path, so
        ' Upload stays disabled until an existing file is named.
        Return txtAddress.Text.Trim() <> "" AndAlso txtUser.Text.Trim() <> "" AndAlso File.Exists(txtFile.Text)
    End Function

    ''' <summary>The address is "host" or "host:port"; a refusal is logged, not thrown.</summary>
    Sub DoUpload(Sender As Object)
        Dim parts = txtAddress.Text.Trim().Split(":"c)
        ' A folder "/data/" and the file C:\x\a.bin give "/data/a.bin"; an empty folder gives
        ' "/a.bin".
        Dim remote = txtRemoteFolder.Text.TrimEnd("/"c) & "/" & Path.GetFileName(txtFile.Text)
        Try
            ' The address "host:2222" gives port 2222, and a plain "host" gives 22. A non-numeric
            ' port makes CInt throw inside the Try, so it is logged like a failed connection.
            Dim port = If(parts.Length > 1, CInt(parts(1)), 22)
            Using client As New ScpClient(parts(0), port, txtUser.Text, txtPassword.Password, RemotePathTransformation.ShellQuote)
                client.Connect()
                client.Upload(New FileInfo(txtFile.Text), remote)
            End Using
            Log.Info($"{txtFile.Text} uploaded to {parts(0)}:{remote}")
        Catch ex As Exception
            Log.Error($"SCP upload to {parts(0)} failed: {ex.Message}")
        End Try
    End Sub
End Class
