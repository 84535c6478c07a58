' Two WPF window code-behinds expose their actions as RelayCommand properties, each pairing a Do
' method with a Can predicate that reads the input boxes. Each window sets DataContext to itself
' on Loaded so those command bindings resolve. The users window adds a cloned user to GenIOUser,
' removes grid rows and calls SaveUsers whenever it closes. The credentials window fills a private
' GenIOUser and closes on OK only when IsValid holds.
Imports System.ComponentModel
Imports System.Windows
Imports GenIOLib
Imports GenIOTerminal.UI

Public Class wndUsersManagement
    ' https://github.com/Syncfusion/WPF-Demos/blob/master/DataGrid/DataGrid/CustomRowSelections.xaml

    Public Sub New()
        InitializeComponent()
    End Sub

    Property CmdCancel As RelayCommand(Of Object) = New RelayCommand(Of Object)(AddressOf DoCancel, AddressOf CanCancel)
    Property CmdAdd As RelayCommand(Of Object) = New RelayCommand(Of Object)(AddressOf DoAdd, AddressOf CanAdd)
    Property CmdRemove As RelayCommand(Of Object) = New RelayCommand(Of Object)(AddressOf DoRemove, AddressOf CanRemove)

    Property Users As ObjectModel.ObservableCollection(Of GenIOUser) = GenIOUser.Users

    Property GenUser As GenIOUser = New GenIOUser

    Private Sub wndUsersManagement_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        txtUser.Focus()
        Me.DataContext = Me

        ' The combo lists every USER_LEVELS value, and index 0 preselects the first one declared.
        cmbLevel.ItemsSource = [Enum].GetValues(GetType(GenIOUser.USER_LEVELS))
        cmbLevel.SelectedIndex = 0
    End Sub

    Function CanCancel(Sender As Object) As Boolean
        Return True
    End Function

    Sub DoCancel(Sender As Object)
        Me.Close()
    End Sub

    Function CanAdd(Sender As Object) As Boolean
        ' Add stays disabled until name and password are non-empty and the repeat matches exactly,
        ' so "abc" against "abc " fails.
        Return (txtUser.Text.Count > 0 AndAlso txtPassword.Password.Count > 0 AndAlso txtPassword.Password = txtRepPassword.Password)
    End Function

    Sub DoAdd(Sender As Object)
        ' PasswordBox.Password cannot be data-bound, so it is copied by hand here and in DoOk.
        GenUser.Password = txtPassword.Password
        ' The added object is GenUser.Clone, while GenUser stays bound to the form and is reset
        ' below for the next entry.
        GenIOUser.AddUser(GenUser.Clone)
        GenUser.Name = ""
        GenUser.Level = GenIOUser.USER_LEVELS.Default
        txtPassword.Password = ""
        txtRepPassword.Password = ""
    End Sub

    Function CanRemove(Sender As Object) As Boolean
        Return (dgrUsers.CurrentItem IsNot Nothing)
    End Function

    Sub DoRemove(Sender As Object)
        Users.Remove(dgrUsers.SelectedItem)
    End Sub

    ''' <summary>
    ''' SaveUsers is called on every close, Cancel included.
    ''' </summary>
    Private Sub wndUsersManagement_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        GenIOUser.SaveUsers()
    End Sub
End Class

Public Class wndCredentials

    Public Sub New()
        InitializeComponent()
    End Sub

    Property CmdCancel As RelayCommand(Of Object) = New RelayCommand(Of Object)(AddressOf DoCancel, AddressOf CanCancel)
    Property CmdOk As RelayCommand(Of Object) = New RelayCommand(Of Object)(AddressOf DoOk, AddressOf CanOk)

    Dim Usr As GenIOUser = New GenIOUser

    Private Sub wndCredentials_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        txtUser.Focus()
        Me.DataContext = Me
        txtPassword.DataContext = Usr
        txtUser.DataContext = Usr
    End Sub

    Function CanCancel(Sender As Object) As Boolean
        Return True
    End Function

    Sub DoCancel(Sender As Object)
        Me.Close()
    End Sub

    Function CanOk(Sender As Object) As Boolean
        Return (txtUser.Text.Count > 0 AndAlso txtPassword.Password.Count > 0)
    End Function

    Sub DoOk(Sender As Object)
        Usr.Password = txtPassword.Password
        ' When IsValid is false the dialog stays open for another attempt.
        If (Usr.IsValid) Then Me.Close()
    End Sub
End Class
