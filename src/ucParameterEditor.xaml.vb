' Mirrors an IsReadOnly dependency property onto the txtValue box, and makes the box select all
' its text whenever it takes keyboard focus or mouse capture.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Public Class ParameterEditor


    ''' <summary>
    ''' Defaults to False, and the callback runs only when the value actually changes.
    ''' </summary>
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register(
    "IsReadOnly", GetType(Boolean), GetType(ParameterEditor), New PropertyMetadata(False, AddressOf ParameterEditor.IsReadOnlyChanged))

    Public Property IsReadOnly As Boolean
        Get
            Return CBool(GetValue(IsReadOnlyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Pushes the new value down to txtValue's own IsReadOnly.
    ''' </summary>
    Public Shared Sub IsReadOnlyChanged(Sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(Sender, ParameterEditor).txtValue.IsReadOnly = CType(Sender, ParameterEditor).IsReadOnly
    End Sub


    Private Sub txtValue_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles txtValue.GotKeyboardFocus
        txtValue.SelectAll()
    End Sub


    Private Sub txtValue_GotMouseCapture(sender As Object, e As MouseEventArgs) Handles txtValue.GotMouseCapture
        txtValue.SelectAll()
    End Sub


    Private Sub txtValue_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtValue.PreviewMouseLeftButtonDown
        If Not txtValue.IsKeyboardFocusWithin Then
            txtValue.Focus()
            ' Swallowing the first click stops it from placing the caret and undoing the
            ' select-all done on focus; later clicks pass through normally.
            e.Handled = True
        End If
    End Sub
End Class
