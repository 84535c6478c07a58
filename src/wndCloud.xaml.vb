' Edits and tests the cloud client code for this application. The window loads the stored code
' into the text box. Testing builds a short-lived GenIODevice aimed at the configured cloud server
' on port 13000 and reports whether Connect succeeded. Closing the window always saves the
' settings, keeping the code only when it has five characters.
Imports System.Windows
Imports System.ComponentModel
Imports GenIOLib
Imports GenIOTerminal.UI


Public Class wndCloud
    Dim Dev As GenIODevice
    Dim Bridge As BridgeProcess
    Public Property CmdCancel As RelayCommand(Of Object)
    Public Property CmdSelect As RelayCommand(Of Object)

    Public Sub New()
        CmdCancel = New RelayCommand(Of Object)(AddressOf DoCancel, AddressOf CanCancel)
        ' CmdSelect runs the connection test, not a selection.
        CmdSelect = New RelayCommand(Of Object)(AddressOf DoTestConnection, AddressOf CanTestConnection)
        InitializeComponent()
        Me.DataContext = Me
        txtClientId.Text = My.Settings.CloudClientId
        txtClientId.Focus()
    End Sub
    Public Function CanCancel(Sender As Object) As Boolean
        Return True
    End Function
    Public Sub DoCancel(Sender As Object)
        Me.Close()
    End Sub

    Public Function CanTestConnection(Sender As Object) As Boolean
        Return True
    End Function
    Public Sub DoTestConnection(Sender As Object)
        ' Only a code of exactly five characters is tested, the only length the Closing handler keeps.
        If txtClientId.Text.Length <> 5 Then
            MessageBox.Show(My.Resources.GenIOMsg.CloudIdLen, "", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' This local device is separate from the class fields. It is closed after the test whether
        ' Connect succeeded or not.
        Dim Dev As New GenIODevice
        Dev.SetIpAndPort(My.Settings.CloudServerIp, 13000, Me.txtClientId.Text)
        If Dev.Connect() Then
            MessageBox.Show(My.Resources.GenIOMsg.CloudConnectionOk, "", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show(My.Resources.GenIOMsg.CloudConnectionFail, "", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        Dev.Close()
    End Sub


    Private Sub wndCloud_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' For example, a four-character code such as "AB12" clears the stored code to Nothing. The
        ' close itself is never cancelled.
        If txtClientId.Text IsNot Nothing AndAlso txtClientId.Text <> "" AndAlso txtClientId.Text.Length = 5 Then
            My.Settings.CloudClientId = txtClientId.Text
        Else
            My.Settings.CloudClientId = Nothing
        End If

        ' Saving here makes the constructor load the same code the next time the window opens.
        My.Settings.Save()
    End Sub
End Class
