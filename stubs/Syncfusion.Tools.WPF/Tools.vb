' Stand-in for the Syncfusion tools (Syncfusion.Tools.WPF): ComboBoxAdv, MaskedTextBox,
' TabControlExt, TabItemExt and DockingManager, each on the nearest WPF control, with only the
' members that GenIO uses. DockingManager activates a selected document by focusing it.

<Assembly: XmlnsDefinition("http://schemas.syncfusion.com/wpf", "Syncfusion.Windows.Tools.Controls")>

Namespace Syncfusion.Windows.Tools.Controls

    Public Class ComboBoxAdv
        Inherits ComboBox
    End Class

    Public Class TabControlExt
        Inherits TabControl
    End Class

    Public Class TabItemExt
        Inherits TabItem
    End Class

    ''' <summary>An address box: the mask is complete when the text reads "host:port".</summary>
    Public Class MaskedTextBox
        Inherits TextBox

        Public ReadOnly Property MaskCompleted As Boolean
            Get
                Dim parts = Text.Split(":"c)
                Dim port As UShort
                Return parts.Length = 2 AndAlso parts(0).Trim() <> "" AndAlso UShort.TryParse(parts(1), port)
            End Get
        End Property
    End Class

    Public Enum DockState
        Dock
        Document
    End Enum

    Public Enum DockSide
        Bottom
    End Enum

    ''' <summary>Shows each child on a tab whose header is the child's attached Header.</summary>
    Public Class DockingManager
        Inherits TabControl

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.RegisterAttached("Header", GetType(Object), GetType(DockingManager))
        Public Shared ReadOnly StateProperty As DependencyProperty = DependencyProperty.RegisterAttached("State", GetType(DockState), GetType(DockingManager))
        Public Shared ReadOnly SideInDockedModeProperty As DependencyProperty = DependencyProperty.RegisterAttached("SideInDockedMode", GetType(DockSide), GetType(DockingManager))

        Public Shared Function GetHeader(element As DependencyObject) As Object
            Return element.GetValue(HeaderProperty)
        End Function
        Public Shared Sub SetHeader(element As DependencyObject, value As Object)
            element.SetValue(HeaderProperty, value)
        End Sub
        Public Shared Function GetState(element As DependencyObject) As DockState
            Return CType(element.GetValue(StateProperty), DockState)
        End Function
        Public Shared Sub SetState(element As DependencyObject, value As DockState)
            element.SetValue(StateProperty, value)
        End Sub
        Public Shared Function GetSideInDockedMode(element As DependencyObject) As DockSide
            Return CType(element.GetValue(SideInDockedModeProperty), DockSide)
        End Function
        Public Shared Sub SetSideInDockedMode(element As DependencyObject, value As DockSide)
            element.SetValue(SideInDockedModeProperty, value)
        End Sub

        Public Property UseDocumentContainer As Boolean

        Public Sub SelectItem(element As Object)
            SelectedItem = element
        End Sub

        ''' <summary>Activates the selected document: keyboard focus moves to its element once it is shown.</summary>
        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim element = TryCast(SelectedItem, UIElement)
            If element Is Nothing Then Return
            element.Focusable = True
            Dispatcher.BeginInvoke(New Action(Sub() element.Focus()), Threading.DispatcherPriority.Input)
        End Sub

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            If TypeOf item Is DependencyObject Then CType(element, TabItem).Header = GetHeader(CType(item, DependencyObject))
        End Sub
    End Class
End Namespace
