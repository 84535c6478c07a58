Namespace My
    ''' <summary>The program's settings, kept per user; brokers and servers default to this machine.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' The whole program shares this one instance. SettingsBase.Synchronized wraps it so that
        ''' reads and writes from several threads go through one lock. Values are loaded from the
        ''' user's configuration on first access, not here.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        ''' <summary>
        ''' Reads through the ApplicationSettingsBase indexer, which returns the stored value or, if
        ''' there is none, the DefaultSettingValue converted to the property's type. CType of
        ''' Nothing yields the type's default (0, False or Nothing), so a setting with neither a
        ''' stored nor a default value reads as that.
        ''' </summary>
        Private Function Setting(Of T)(name As String) As T
            Return CType(Me(name), T)
        End Function

        ''' <summary>
        ''' Setup reads this as its LANGUAGES enum, so the default 1 is EN (ES is 0, CAT 2, DE 3).
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("1")>
        Public Property Language As Integer
            Get
                Return Setting(Of Integer)(NameOf(Language))
            End Get
            Set(value As Integer)
                ' Assigning through the indexer raises SettingChanging, which a handler may
                ' cancel, and then PropertyChanged. The value lives only in memory until Save is
                ' called, which Setup's setters do right away.
                Me(NameOf(Language)) = value
            End Set
        End Property
        ''' <summary>
        ''' The tester broker and port are separate from MQTTBroker and MQTTPort, so the two links
        ''' can point at different brokers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("127.0.0.1")>
        Public Property TesterMQTTBroker As String
            Get
                Return Setting(Of String)(NameOf(TesterMQTTBroker))
            End Get
            Set(value As String)
                Me(NameOf(TesterMQTTBroker)) = value
            End Set
        End Property
        ''' <summary>
        ''' 1883 is the standard unencrypted MQTT port.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("1883")>
        Public Property TesterMQTTPort As Integer
            Get
                Return Setting(Of Integer)(NameOf(TesterMQTTPort))
            End Get
            Set(value As Integer)
                Me(NameOf(TesterMQTTPort)) = value
            End Set
        End Property
        ''' <summary>
        ''' DefaultTimeOut and DefaultGapPacketTime are plain integers with no range check here;
        ''' Setup writes whatever the grid gives it, including zero or negative numbers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("1000")>
        Public Property DefaultTimeOut As Integer
            Get
                Return Setting(Of Integer)(NameOf(DefaultTimeOut))
            End Get
            Set(value As Integer)
                Me(NameOf(DefaultTimeOut)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("20")>
        Public Property DefaultGapPacketTime As Integer
            Get
                Return Setting(Of Integer)(NameOf(DefaultGapPacketTime))
            End Get
            Set(value As Integer)
                Me(NameOf(DefaultGapPacketTime)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property StandAloneParameters As Boolean
            Get
                Return Setting(Of Boolean)(NameOf(StandAloneParameters))
            End Get
            Set(value As Boolean)
                Me(NameOf(StandAloneParameters)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property StandAloneSections As Boolean
            Get
                Return Setting(Of Boolean)(NameOf(StandAloneSections))
            End Get
            Set(value As Boolean)
                Me(NameOf(StandAloneSections)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property StandAloneUploader As Boolean
            Get
                Return Setting(Of Boolean)(NameOf(StandAloneUploader))
            End Get
            Set(value As Boolean)
                Me(NameOf(StandAloneUploader)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property StandAloneTerminal As Boolean
            Get
                Return Setting(Of Boolean)(NameOf(StandAloneTerminal))
            End Get
            Set(value As Boolean)
                Me(NameOf(StandAloneTerminal)) = value
            End Set
        End Property
        ''' <summary>
        ''' Kept as a Byte, so only 0 to 255 can be held; Setup exposes it with the same type.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("1")>
        Public Property ProtocolAddress As Byte
            Get
                Return Setting(Of Byte)(NameOf(ProtocolAddress))
            End Get
            Set(value As Byte)
                Me(NameOf(ProtocolAddress)) = value
            End Set
        End Property
        ''' <summary>
        ''' Ports and file paths default to the empty string, so a fresh user reads "" rather than
        ''' Nothing. CloudClientId is the only setting in this class without a DefaultSettingValue,
        ''' so it alone starts as Nothing.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property GenIOPort As String
            Get
                Return Setting(Of String)(NameOf(GenIOPort))
            End Get
            Set(value As String)
                Me(NameOf(GenIOPort)) = value
            End Set
        End Property
        ''' <summary>Nothing until a 5-character id is kept by the cloud window.</summary>
        <Global.System.Configuration.UserScopedSetting()>
        Public Property CloudClientId As String
            Get
                Return Setting(Of String)(NameOf(CloudClientId))
            End Get
            Set(value As String)
                Me(NameOf(CloudClientId)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("127.0.0.1")>
        Public Property CloudServerIp As String
            Get
                Return Setting(Of String)(NameOf(CloudServerIp))
            End Get
            Set(value As String)
                Me(NameOf(CloudServerIp)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("127.0.0.1")>
        Public Property MQTTBroker As String
            Get
                Return Setting(Of String)(NameOf(MQTTBroker))
            End Get
            Set(value As String)
                Me(NameOf(MQTTBroker)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("1883")>
        Public Property MQTTPort As Integer
            Get
                Return Setting(Of Integer)(NameOf(MQTTPort))
            End Get
            Set(value As Integer)
                Me(NameOf(MQTTPort)) = value
            End Set
        End Property
        ''' <summary>A Connections.BAUDS value; 4 is 115200.</summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("4")>
        Public Property Bauds As Integer
            Get
                ' Stored as a plain Integer rather than the enum. Setup converts it with CType,
                ' which accepts any number, so a value outside Connections.BAUDS reads back
                ' without error.
                Return Setting(Of Integer)(NameOf(Bauds))
            End Get
            Set(value As Integer)
                Me(NameOf(Bauds)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property FirmPort As String
            Get
                Return Setting(Of String)(NameOf(FirmPort))
            End Get
            Set(value As String)
                Me(NameOf(FirmPort)) = value
            End Set
        End Property
        ''' <summary>
        ''' The only Boolean in this class whose default is True; the four StandAlone settings start
        ''' as False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property RecoverLastFile As Boolean
            Get
                Return Setting(Of Boolean)(NameOf(RecoverLastFile))
            End Get
            Set(value As Boolean)
                Me(NameOf(RecoverLastFile)) = value
            End Set
        End Property
        ''' <summary>
        ''' FirmFile and ParameterFile hold paths as text; nothing here checks that the file exists.
        ''' </summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property FirmFile As String
            Get
                Return Setting(Of String)(NameOf(FirmFile))
            End Get
            Set(value As String)
                Me(NameOf(FirmFile)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property ParsPort As String
            Get
                Return Setting(Of String)(NameOf(ParsPort))
            End Get
            Set(value As String)
                Me(NameOf(ParsPort)) = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property ParameterFile As String
            Get
                Return Setting(Of String)(NameOf(ParameterFile))
            End Get
            Set(value As String)
                Me(NameOf(ParameterFile)) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' HideModuleName keeps the module's name out of IntelliSense; because the property is a member
    ''' of a module in namespace My, it is reached as My.Settings.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                ' Returns the single synchronized Default instance, so every My.Settings access in
                ' the program, Setup's included, shares one set of in-memory values and one Save.
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
