' Stand-in for the Syncfusion SfTextBoxExt (Syncfusion.SfInput.WPF): a plain WPF TextBox.

<Assembly: XmlnsDefinition("http://schemas.syncfusion.com/wpf", "Syncfusion.Windows.Controls.Input")>

Namespace Syncfusion.Windows.Controls.Input
    Public Class SfTextBoxExt
        Inherits TextBox
    End Class
End Namespace
