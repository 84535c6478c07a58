Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GenIOLib
Imports GenIOTerminal.UI

''' <summary>Lists the firmware sections of Sections.txt that a partial upload writes; they are saved on close.</summary>
Public Class SectionsWindow
    Property CmdAdd As New RelayCommand(Of Object)(AddressOf DoAdd, AddressOf CanAdd)
    Property CmdRemove As New RelayCommand(Of Object)(AddressOf DoRemove, AddressOf CanRemove)
    ''' <summary>
    ''' Section.Load runs once, when the window is created and before InitializeComponent; edits
    ''' change only this collection until the window closes.
    ''' </summary>
    Property Sections As New ObservableCollection(Of Section)(Section.Load())

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

    Function CanAdd(Sender As Object) As Boolean
        Dim start, length As Integer
        Return txtName.Text.Trim() <> "" AndAlso Not txtName.Text.Contains(";") AndAlso Integer.TryParse(txtStart.Text, start) AndAlso Integer.TryParse(txtLength.Text, length) AndAlso start >= 0 AndAlso length >= 0
    End Function

    Sub DoAdd(Sender As Object)
        ' CInt repeats the parse that CanAdd already passed; a Length of 0 is accepted.
        Sections.Add(New Section With {.Name = txtName.Text.Trim(), .Start = CInt(txtStart.Text), .Length = CInt(txtLength.Text)})
        txtName.Clear()
        txtStart.Clear()
        txtLength.Clear()
    End Sub

    Function CanRemove(Sender As Object) As Boolean
        Return dgrSections.SelectedItem IsNot Nothing
    End Function

    Sub DoRemove(Sender As Object)
        Sections.Remove(dgrSections.SelectedItem)
    End Sub

    Private Sub SectionsWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The list is saved only on Closing, so every close rewrites it whether it changed or not,
        ' and edits are not written if the process ends without the window closing.
        Section.Save(Sections)
    End Sub
End Class
