Imports GenIOLib
Imports NLog

Public Class Logger
   ''' <summary>
   ''' Habilita el Log para la aplicacion
   ''' </summary>
   Public Shared Sub EnableLog()
      'Habilita el registro de eventos
      Globals.Log = LogManager.GetCurrentClassLogger()

      ' The library then logs through the same NLog logger as the application.
      GenIOLib.Globals.Log = Globals.Log
   End Sub
End Class
