' Picks a culture from the saved language setting and applies it to the current thread, to threads
' created later and to WPF element formatting, then branches on the command line. With exactly one
' argument it enables logging, configures the library environment with tester MQTT settings, loads
' connections and users, and for "-u", "-s", "-p" or "-t" shows that tool's window modally and
' then ends the process. With any other argument count it launches a separate copy of the
' executable for each tool whose stand-alone setting is on.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports GenIOLib

Partial Public Class Application
   Inherits System.Windows.Application

   ''' <summary>
   ''' Becomes True only when the single argument is "-gt"; it stays False for any other argument or
   ''' argument count.
   ''' </summary>
   Public Shared Property GenioTesterEnabled As Boolean = False

   Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

      Dim newCulture As CultureInfo = Nothing
      Select Case CType(My.Settings.Language, Setup.LANGUAGES)
         Case Setup.LANGUAGES.ES
            ' Spanish code here
            newCulture = New CultureInfo("es-ES")
         Case Setup.LANGUAGES.EN
            ' English code here
            newCulture = New CultureInfo("en-US")
         Case Setup.LANGUAGES.CAT
            ' Catalan code here
            newCulture = New CultureInfo("ca-ES")
         Case Setup.LANGUAGES.DE
            newCulture = New CultureInfo("de-DE")
         ' Any unrecognised stored language value falls back to US English.
         Case Else
            newCulture = New CultureInfo("en-US")
      End Select

      If newCulture IsNot Nothing Then
         Thread.CurrentThread.CurrentCulture = newCulture
         Thread.CurrentThread.CurrentUICulture = newCulture
         ' The defaults give threads created after this point the same culture as the startup
         ' thread.
         CultureInfo.DefaultThreadCurrentCulture = newCulture
         CultureInfo.DefaultThreadCurrentUICulture = newCulture
      End If
      ' Makes WPF elements format bound dates and numbers with the chosen culture instead of the
      ' en-US language they otherwise default to.
      FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))


      If e.Args.Length = 1 Then
         Logger.EnableLog()

         Dim testerSetting As New MqttSetup
         ' With "-gt" the tester is enabled, but no Case below matches it, so no tool window opens
         ' and startup carries on.
         testerSetting.IsEnabled = (e.Args(0) = "-gt")
         testerSetting.Broker = My.Settings.TesterMQTTBroker
         testerSetting.Port = My.Settings.TesterMQTTPort
         GenioTesterEnabled = testerSetting.IsEnabled
         GenIOLib.Globals.SetEnvironment(AppDomain.CurrentDomain.BaseDirectory, CType(My.Settings.Language, Setup.LANGUAGES).ToString(), My.Settings.DefaultTimeOut, My.Settings.DefaultGapPacketTime, testerSetting)
         Connections.Load()
         Connections.ProtocolAddress = My.Settings.ProtocolAddress
         GenIOUser.LoadUsers()
         Select Case (e.Args(0))
            Case "-u"
               Dim Uploader As New FirmwareUploadWindow()
               Uploader.ShowDialog()
               End
            Case "-s"
               Dim Sections As New SectionsWindow()
               Sections.ShowDialog()
               End
            Case "-p"
               Dim parameters As New wndParameters()
               parameters.ShowDialog()
               End
            Case "-t"
               Dim terminal As New wndTerminal()
               terminal.ShowDialog()
               End
         End Select

      Else
         ' One ProcessStartInfo is reused, with each block overwriting Arguments before starting.
         ' For example, with parameters and terminal both enabled, two processes start, one with
         ' "-p" and one with "-t", and each takes the single-argument path.
         Dim psi As New ProcessStartInfo
         If My.Settings.StandAloneParameters Then
            psi.Arguments = "-p"
            psi.FileName = "GenIO.exe"
            psi.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            Process.Start(psi)
         End If
         If My.Settings.StandAloneSections Then
            psi.Arguments = "-s"
            psi.FileName = "GenIO.exe"
            psi.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            Process.Start(psi)
         End If
         If My.Settings.StandAloneUploader Then
            psi.Arguments = "-u"
            psi.FileName = "GenIO.exe"
            psi.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            Process.Start(psi)
         End If
         If My.Settings.StandAloneTerminal Then
            psi.Arguments = "-t"
            psi.FileName = "GenIO.exe"
            psi.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            Process.Start(psi)
         End If
      End If
   End Sub
End Class
