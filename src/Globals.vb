Public Module Globals
    ''' <summary>
    ''' Stays Nothing until assigned, so set it before any logging call.
    ''' </summary>
    Public Log As NLog.Logger

    ''' <summary>The light background of the parameters window's menu.</summary>
    Public lightBackgroundBrush As New SolidColorBrush(Color.FromRgb(&HE3, &HF2, &HFD))
End Module
