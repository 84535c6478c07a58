Module Globals
    ''' <summary>
    ''' Stays Nothing until assigned, so set it before any logging call.
    ''' </summary>
    Public Log As NLog.Logger
End Module
