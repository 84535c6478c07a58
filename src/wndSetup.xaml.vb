Imports System.Windows
Imports Syncfusion.Windows.PropertyGrid
Imports GenIOLib


''' <summary>
''' Logica di interazione per wndSetup.xaml
''' </summary>
Partial Class wndSetup
    Inherits Window
#Region "Init"
    Public Sub New()

        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()
    End Sub

    Private Sub wndSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A new Setup instance is bound on every load, and the grid edits that instance.
        pgProperties.SelectedObject = New Setup
    End Sub
#End Region
End Class
