Imports System.Globalization
Imports System.Resources

Namespace My.Resources
    ''' <summary>The program's messages, read from GenIOMsg.resx in the UI culture; public, so that XAML can name them.</summary>
    Public Class GenIOMsg
        ''' <summary>
        ''' The base name must match the embedded resource's manifest name, which is the namespace
        ''' plus the file name; if it doesn't, every lookup throws MissingManifestResourceException.
        ''' It is declared above the text properties because shared initializers run in textual
        ''' order, so Text would otherwise call GetString on Nothing.
        ''' </summary>
        Public Shared ReadOnly Property ResourceManager As New ResourceManager("GenIO.My.Resources.GenIOMsg", GetType(GenIOMsg).Assembly)

        ''' <summary>
        ''' Looks the key up in the current UI culture and falls back through parent cultures to the
        ''' neutral resources. A key found nowhere gives Nothing, not an exception.
        ''' </summary>
        Private Shared Function Text(name As String) As String
            Return ResourceManager.GetString(name, CultureInfo.CurrentUICulture)
        End Function

        ''' <summary>
        ''' Each text is read once, when the class's shared members are initialized, and is then
        ''' kept. Switching CurrentUICulture afterwards does not change these values, so the culture
        ''' must be set before any of them is first used. NameOf makes the resource key the
        ''' property's own name, so renaming a property also renames the key it looks up, and the
        ''' resx entry has to be renamed with it.
        ''' </summary>
        Public Shared ReadOnly Property CloudConnectionFail As String = Text(NameOf(CloudConnectionFail))
        Public Shared ReadOnly Property CloudConnectionOk As String = Text(NameOf(CloudConnectionOk))
        Public Shared ReadOnly Property CloudIdLen As String = Text(NameOf(CloudIdLen))
        Public Shared ReadOnly Property CountersSaved As String = Text(NameOf(CountersSaved))
        Public Shared ReadOnly Property DeleteCountersQuery As String = Text(NameOf(DeleteCountersQuery))
        Public Shared ReadOnly Property FileCntCounters As String = Text(NameOf(FileCntCounters))
        Public Shared ReadOnly Property FileCntDevice As String = Text(NameOf(FileCntDevice))
        Public Shared ReadOnly Property FileCntGroupedErrors As String = Text(NameOf(FileCntGroupedErrors))
        Public Shared ReadOnly Property FileCntLastErrors As String = Text(NameOf(FileCntLastErrors))
        Public Shared ReadOnly Property FileCntLocalTime As String = Text(NameOf(FileCntLocalTime))
        Public Shared ReadOnly Property FirmBadId As String = Text(NameOf(FirmBadId))
        Public Shared ReadOnly Property LogCommPortNotDefined As String = Text(NameOf(LogCommPortNotDefined))
        Public Shared ReadOnly Property LogData As String = Text(NameOf(LogData))
        Public Shared ReadOnly Property LogFirmBadId As String = Text(NameOf(LogFirmBadId))
        Public Shared ReadOnly Property LogIpAdd As String = Text(NameOf(LogIpAdd))
        Public Shared ReadOnly Property LogIpBadFormat As String = Text(NameOf(LogIpBadFormat))
        Public Shared ReadOnly Property LogIpRemoved As String = Text(NameOf(LogIpRemoved))
        Public Shared ReadOnly Property LogLoadParsFailed As String = Text(NameOf(LogLoadParsFailed))
        Public Shared ReadOnly Property LogParLoadedSuccessful As String = Text(NameOf(LogParLoadedSuccessful))
        Public Shared ReadOnly Property LogParProfileLoaded As String = Text(NameOf(LogParProfileLoaded))
        Public Shared ReadOnly Property LogParSavedSuccessful As String = Text(NameOf(LogParSavedSuccessful))
        Public Shared ReadOnly Property LogStartApp As String = Text(NameOf(LogStartApp))
        Public Shared ReadOnly Property ProcessorFileMissing As String = Text(NameOf(ProcessorFileMissing))
        Public Shared ReadOnly Property ProcessorUnknown As String = Text(NameOf(ProcessorUnknown))
        Public Shared ReadOnly Property SignatureError As String = Text(NameOf(SignatureError))
        ''' <summary>
        ''' Lower-case names stay as they are because ResourceManager matches keys case-sensitively
        ''' unless IgnoreCase is set; btnClear looks up exactly btnClear.
        ''' </summary>
        Public Shared ReadOnly Property btnClear As String = Text(NameOf(btnClear))
        Public Shared ReadOnly Property btnMultiUpload As String = Text(NameOf(btnMultiUpload))
        Public Shared ReadOnly Property btnOpenGSU As String = Text(NameOf(btnOpenGSU))
        Public Shared ReadOnly Property btnSaveGSU As String = Text(NameOf(btnSaveGSU))
        Public Shared ReadOnly Property btnUpload As String = Text(NameOf(btnUpload))
        Public Shared ReadOnly Property devicePort As String = Text(NameOf(devicePort))
        Public Shared ReadOnly Property menParameters As String = Text(NameOf(menParameters))
        Public Shared ReadOnly Property menParsCreateHeader As String = Text(NameOf(menParsCreateHeader))
        Public Shared ReadOnly Property menParsFiletype As String = Text(NameOf(menParsFiletype))
        Public Shared ReadOnly Property menParsLoadBin As String = Text(NameOf(menParsLoadBin))
        Public Shared ReadOnly Property menParsSaveBin As String = Text(NameOf(menParsSaveBin))
        Public Shared ReadOnly Property menParsSelectProfile As String = Text(NameOf(menParsSelectProfile))
        Public Shared ReadOnly Property parLoadLastProfile As String = Text(NameOf(parLoadLastProfile))
    End Class
End Namespace
