Imports GenIOLib

''' <summary>The settings that a user sets in wndSetup's grid; each property reads and keeps My.Settings.</summary>
Public Class Setup
    ''' <summary>
    ''' The members' numbers, ES 0 to DE 3, are what My.Settings.Language stores; reordering them
    ''' would change the language that every existing user has saved.
    ''' </summary>
    Public Enum LANGUAGES
        ES
        EN
        CAT
        DE
    End Enum

    ''' <summary>
    ''' Saves all settings, not just the one just set, so values changed elsewhere on My.Settings
    ''' are written too. Only the settings listed below can be changed through this class; ports,
    ''' file paths and the cloud client id are not among them.
    ''' </summary>
    Private Shared Sub Keep()
        My.Settings.Save()
    End Sub

    Public Property Language As LANGUAGES
        Get
            ' CType to an enum does not validate: a stored 7 reads back as a LANGUAGES value with
            ' no named member.
            Return CType(My.Settings.Language, LANGUAGES)
        End Get
        Set(value As LANGUAGES)
            ' Each setter writes the value and saves at once, so every edit in the grid costs one
            ' write of the user configuration. A Save failure is not caught here and reaches the
            ' caller.
            My.Settings.Language = value
            Keep()
        End Set
    End Property
    Public Property DefaultTimeOut As Integer
        Get
            Return My.Settings.DefaultTimeOut
        End Get
        Set(value As Integer)
            My.Settings.DefaultTimeOut = value
            Keep()
        End Set
    End Property
    Public Property DefaultGapPacketTime As Integer
        Get
            Return My.Settings.DefaultGapPacketTime
        End Get
        Set(value As Integer)
            My.Settings.DefaultGapPacketTime = value
            Keep()
        End Set
    End Property
    ''' <summary>
    ''' Byte, matching the setting, so a value over 255 cannot be assigned.
    ''' </summary>
    Public Property ProtocolAddress As Byte
        Get
            Return My.Settings.ProtocolAddress
        End Get
        Set(value As Byte)
            My.Settings.ProtocolAddress = value
            Keep()
        End Set
    End Property
    ''' <summary>
    ''' Stored as the enum's number; the cast back has the same lack of range check as Language.
    ''' </summary>
    Public Property Bauds As Connections.BAUDS
        Get
            Return CType(My.Settings.Bauds, Connections.BAUDS)
        End Get
        Set(value As Connections.BAUDS)
            My.Settings.Bauds = value
            Keep()
        End Set
    End Property
    ''' <summary>
    ''' Broker addresses and ports are kept as typed, with no check of format or range.
    ''' </summary>
    Public Property MQTTBroker As String
        Get
            Return My.Settings.MQTTBroker
        End Get
        Set(value As String)
            My.Settings.MQTTBroker = value
            Keep()
        End Set
    End Property
    Public Property MQTTPort As Integer
        Get
            Return My.Settings.MQTTPort
        End Get
        Set(value As Integer)
            My.Settings.MQTTPort = value
            Keep()
        End Set
    End Property
    Public Property TesterMQTTBroker As String
        Get
            Return My.Settings.TesterMQTTBroker
        End Get
        Set(value As String)
            My.Settings.TesterMQTTBroker = value
            Keep()
        End Set
    End Property
    Public Property TesterMQTTPort As Integer
        Get
            Return My.Settings.TesterMQTTPort
        End Get
        Set(value As Integer)
            My.Settings.TesterMQTTPort = value
            Keep()
        End Set
    End Property
    Public Property CloudServerIp As String
        Get
            Return My.Settings.CloudServerIp
        End Get
        Set(value As String)
            My.Settings.CloudServerIp = value
            Keep()
        End Set
    End Property
    Public Property StandAloneParameters As Boolean
        Get
            Return My.Settings.StandAloneParameters
        End Get
        Set(value As Boolean)
            My.Settings.StandAloneParameters = value
            Keep()
        End Set
    End Property
    Public Property StandAloneSections As Boolean
        Get
            Return My.Settings.StandAloneSections
        End Get
        Set(value As Boolean)
            My.Settings.StandAloneSections = value
            Keep()
        End Set
    End Property
    Public Property StandAloneUploader As Boolean
        Get
            Return My.Settings.StandAloneUploader
        End Get
        Set(value As Boolean)
            My.Settings.StandAloneUploader = value
            Keep()
        End Set
    End Property
    Public Property StandAloneTerminal As Boolean
        Get
            Return My.Settings.StandAloneTerminal
        End Get
        Set(value As Boolean)
            My.Settings.StandAloneTerminal = value
            Keep()
        End Set
    End Property
    Public Property RecoverLastFile As Boolean
        Get
            Return My.Settings.RecoverLastFile
        End Get
        Set(value As Boolean)
            My.Settings.RecoverLastFile = value
            Keep()
        End Set
    End Property
End Class
