Imports System.Reflection
Imports System.Windows

''' <summary>
''' Logica di interazione per wndTerminal.xaml
''' </summary>
Public Class wndTerminal

#Region "Init"
    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()
    End Sub

    Private Sub wndTerminal_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Title = String.Format("Terminal {0}", Assembly.GetExecutingAssembly.GetName.Version.ToString)
        ' Restore first so the size and position below take effect instead of being kept for
        ' later.
        Me.WindowState = WindowState.Normal
        ' Left half of the primary screen at full height, anchored top-left.
        Me.Width = SystemParameters.PrimaryScreenWidth / 2
        Me.Height = SystemParameters.PrimaryScreenHeight
        Top = 0
        Left = 0
    End Sub
#End Region

End Class
