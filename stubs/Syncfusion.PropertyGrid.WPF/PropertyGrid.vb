' Stand-in for the Syncfusion PropertyGrid (Syncfusion.PropertyGrid.WPF): one row per public
' property of SelectedObject, with a check box, a list or a text box bound two-way to it, which
' writes the property as the user types.

<Assembly: XmlnsDefinition("http://schemas.syncfusion.com/wpf", "Syncfusion.Windows.PropertyGrid")>

Namespace Syncfusion.Windows.PropertyGrid
    Public Class PropertyGrid
        Inherits ScrollViewer

        Private _SelectedObject As Object

        Public Property SelectedObject As Object
            Get
                Return _SelectedObject
            End Get
            Set(value As Object)
                _SelectedObject = value
                Dim rows As New Grid With {.DataContext = value}
                rows.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
                rows.ColumnDefinitions.Add(New ColumnDefinition())
                If value IsNot Nothing Then
                    ' Every public property with both a getter and a setter gets a row, and
                    ' attributes are not read. The Syncfusion grid, by contrast, hides a property
                    ' marked Browsable(False).
                    For Each p In value.GetType().GetProperties().Where(Function(q) q.CanRead AndAlso q.CanWrite)
                        Dim editor As FrameworkElement
                        Dim bind As New Binding(p.Name) With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}
                        If p.PropertyType Is GetType(Boolean) Then
                            editor = New CheckBox()
                            editor.SetBinding(CheckBox.IsCheckedProperty, bind)
                        ElseIf p.PropertyType.IsEnum Then
                            editor = New ComboBox With {.ItemsSource = [Enum].GetValues(p.PropertyType)}
                            editor.SetBinding(ComboBox.SelectedItemProperty, bind)
                        Else
                            editor = New TextBox()
                            editor.SetBinding(TextBox.TextProperty, bind)
                        End If
                        Dim name As New Label With {.Content = p.Name}
                        rows.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
                        Grid.SetRow(name, rows.RowDefinitions.Count - 1)
                        Grid.SetRow(editor, rows.RowDefinitions.Count - 1)
                        Grid.SetColumn(editor, 1)
                        rows.Children.Add(name)
                        rows.Children.Add(editor)
                    Next
                End If
                Content = rows
            End Set
        End Property
    End Class
End Namespace
