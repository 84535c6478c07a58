' Shows a splash window that loads a logo from the application folder, displays the assembly
' version, and closes after four seconds or at the first mouse press. Loaded starts the timer, and
' both the tick and the mouse handler stop it before closing.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Imports GenIOLib

''' <summary>
''' Interaction logic for wndSplash.xaml
''' </summary>
Partial Class wndSplash
    Inherits Window

    Dim WithEvents Tmr As New DispatcherTimer

#Region "Init"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick
        Tmr.Stop()
        Close()
    End Sub

    Private Sub wndSplash_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim ImageURL As String = Nothing

        ' If Logo.png exists it replaces the built-in icon and title, which are hidden; with only
        ' Base.png, or neither file, imgLogo keeps whatever source the XAML gives it.
        If (IO.File.Exists(AppFolder & "\Logo.png")) Then
            ImageURL = AppFolder & "\Logo.png"
            pbIcon.Visibility = Visibility.Hidden
            lblTitle.Visibility = Visibility.Hidden
        ElseIf (IO.File.Exists(AppFolder & "\Base.png")) Then
            ImageURL = Nothing 'Usa quella di default
        End If

        ' A missing or unreadable image is ignored so the splash still appears.
        Try
            If Not ImageURL Is Nothing Then
                Dim img As New BitmapImage
                img.BeginInit()
                img.UriSource = New Uri(ImageURL)
                img.EndInit()
                imgLogo.Source = img
            End If
        Catch
        End Try

        lblVersion.Content = " Version " & Assembly.GetExecutingAssembly.GetName.Version.ToString

        Tmr.Interval = New TimeSpan(0, 0, 4)
        Tmr.Start()
    End Sub
#End Region

    Private Sub wndSplash_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
        Tmr.Stop()
        Close()
    End Sub
End Class
