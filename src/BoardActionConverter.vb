' Maps a board action state to a background brush for WPF bindings. NOTNULL and any unlisted value
' give white. PROGRAM, DONE and ERROR give half-transparent (alpha 128) amber, green and red.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports GenIOLib.BoardAction

''' <summary>
''' Convertidor para las acciones de la placa
''' </summary>
Public Class BoardActionConverter
   Implements IValueConverter

   Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

      Select Case CType(value, STATES)
         Case STATES.NOTNULL
            Return Brushes.White
         Case STATES.PROGRAM
            ' A new brush is created on each call, so bound items never share a brush instance.
            Return New SolidColorBrush(Color.FromArgb(128, 216, 181, 27))
         Case STATES.DONE
            Return New SolidColorBrush(Color.FromArgb(128, 0, 128, 0))
         Case STATES.ERROR
            Return New SolidColorBrush(Color.FromArgb(128, 255, 0, 0))
         Case Else
            Return Brushes.White
      End Select
   End Function

   Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
      ' Converting back throws, so bindings using this converter must be one-way.
      Throw New NotImplementedException
   End Function
End Class
