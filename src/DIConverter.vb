' Maps a digital input state to a WPF background brush. ON gives green and ERROR gives red, both
' at alpha 180. OFF gives a fainter amber at alpha 90, NONE gives thistle, and any other value
' gives white.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports GenIOLib.DigitalInput


Public Class DIConverter
   Implements IValueConverter

   Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert


      Select Case CType(value, STATES)
         Case STATES.ON
            Return New SolidColorBrush(Color.FromArgb(180, 0, 128, 0))
         Case STATES.OFF
            Return New SolidColorBrush(Color.FromArgb(90, 216, 181, 27))
         Case STATES.ERROR
            Return New SolidColorBrush(Color.FromArgb(180, 255, 0, 0))
         Case STATES.NONE
            Return Brushes.Thistle
         Case Else
            Return Brushes.White
      End Select

   End Function

   Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      ' Converting back throws, so bindings using this converter must be one-way.
      Throw New NotImplementedException
   End Function
End Class
