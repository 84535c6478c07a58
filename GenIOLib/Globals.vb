''' <summary>
''' The environment that the program hands to the library: log, folder, language, timeouts and
''' the tester broker.
''' </summary>
Public Module Globals
    Public Log As NLog.Logger = NLog.LogManager.GetLogger("GenIOLib")

    ''' <summary>The program's folder, ending in a separator.</summary>
    Public Property AppFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public Property Language As String = "EN"
    Public Property DefaultTimeOut As Integer = 1000
    Public Property DefaultGapPacketTime As Integer = 20
    Public Property Tester As New MqttSetup

    ''' <summary>Cloud links are slower, so their timeout and gap are this many times longer.</summary>
    Private Const CloudFactor As Integer = 4
    Friend TimeOut As Integer = DefaultTimeOut
    Friend GapPacketTime As Integer = DefaultGapPacketTime

    Public Sub SetEnvironment(folder As String, lang As String, timeOutMs As Integer, gapMs As Integer, testerSetup As MqttSetup)
        AppFolder = If(folder.EndsWith(Path.DirectorySeparatorChar.ToString()), folder, folder & Path.DirectorySeparatorChar)
        Language = lang
        DefaultTimeOut = timeOutMs
        DefaultGapPacketTime = gapMs
        Tester = testerSetup
        SetCloudParameters(False)
    End Sub

    Public Sub SetCloudParameters(isCloud As Boolean)
        Dim factor = If(isCloud, CloudFactor, 1)
        TimeOut = DefaultTimeOut * factor
        GapPacketTime = DefaultGapPacketTime * factor
    End Sub
End Module

''' <summary>The MQTT broker that receives the data-log lines of a tester (switch -gt).</summary>
Public Class MqttSetup
    Public Property IsEnabled As Boolean
    Public Property Broker As String
    Public Property Port As Integer
End Class
