Imports System.Runtime.CompilerServices

''' <summary>An item of the board, named by its position ("DI 1"), that tells the grids of its changes.</summary>
Public MustInherit Class GenIOItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' A plain property, so renaming an item raises no PropertyChanged.
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' No event is raised when the value is unchanged; the event names the calling property through
    ''' CallerMemberName, so each setter needs only the field.
    ''' </summary>
    Protected Sub SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional prop As String = Nothing)
        If EqualityComparer(Of T).Default.Equals(field, value) Then Return
        field = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub
End Class

Public Class DigitalInput
    Inherits GenIOItem

    ''' <summary>
    ''' Stored as Byte values: NONE 0, OFF 1, ON 2, ERROR 3.
    ''' </summary>
    Public Enum STATES As Byte
        NONE
        OFF
        [ON]
        [ERROR]
    End Enum

    Private _Value As STATES
    Public Property Value As STATES
        Get
            Return _Value
        End Get
        Set(value As STATES)
            SetField(_Value, value)
        End Set
    End Property
End Class

Public Class DigitalOutput
    Inherits GenIOItem

    ''' <summary>
    ''' The output's value is a raw byte, while ForcedValue below is a Boolean.
    ''' </summary>
    Private _Value As Byte
    Public Property Value As Byte
        Get
            Return _Value
        End Get
        Set(value As Byte)
            SetField(_Value, value)
        End Set
    End Property
    ''' <summary>In OpenLoop the output is held at ForcedValue while Forced is set.</summary>
    Public Property Forced As Boolean
    ''' <summary>
    ''' Forced and ForcedValue are plain properties, so changing them raises no PropertyChanged.
    ''' </summary>
    Public Property ForcedValue As Boolean
End Class

Public Class AnalogInput
    Inherits GenIOItem

    Private _Value As UShort
    Public Property Value As UShort
        Get
            Return _Value
        End Get
        Set(value As UShort)
            SetField(_Value, value)
        End Set
    End Property
End Class

Public Class AnalogOutput
    Inherits GenIOItem

    Private _Value As UShort
    Public Property Value As UShort
        Get
            Return _Value
        End Get
        Set(value As UShort)
            SetField(_Value, value)
        End Set
    End Property
    ''' <summary>
    ''' Unlike Value, ForcedValue raises no PropertyChanged, so a grid bound to it is not told when
    ''' it changes.
    ''' </summary>
    Public Property ForcedValue As UShort
End Class

Public Class BoardAction
    Inherits GenIOItem

    ''' <summary>
    ''' Stored as Byte values: NOTNULL 0, PROGRAM 1, DONE 2, ERROR 3.
    ''' </summary>
    Public Enum STATES As Byte
        NOTNULL
        PROGRAM
        DONE
        [ERROR]
    End Enum

    Private _Value As STATES
    Public Property Value As STATES
        Get
            Return _Value
        End Get
        Set(value As STATES)
            SetField(_Value, value)
        End Set
    End Property
End Class

''' <summary>A recorded incidence: with UseDateTime its two numbers are a date and a time.</summary>
Public Class Incidence
    Inherits GenIOItem

    ''' <summary>
    ''' The group code is a single byte, while the other numbers of an incidence are UInteger.
    ''' </summary>
    Private _GroupCode As Byte
    Public Property GroupCode As Byte
        Get
            Return _GroupCode
        End Get
        Set(value As Byte)
            SetField(_GroupCode, value)
        End Set
    End Property
    Private _Operation As UInteger
    Public Property Operation As UInteger
        Get
            Return _Operation
        End Get
        Set(value As UInteger)
            SetField(_Operation, value)
        End Set
    End Property
    Private _Value As UInteger
    Public Property Value As UInteger
        Get
            Return _Value
        End Get
        Set(value As UInteger)
            SetField(_Value, value)
        End Set
    End Property
    ''' <summary>
    ''' OperationDate and OperationTime stay raw UInteger numbers; this class does not convert them
    ''' to a Date.
    ''' </summary>
    Private _OperationDate As UInteger
    Public Property OperationDate As UInteger
        Get
            Return _OperationDate
        End Get
        Set(value As UInteger)
            SetField(_OperationDate, value)
        End Set
    End Property
    Private _OperationTime As UInteger
    Public Property OperationTime As UInteger
        Get
            Return _OperationTime
        End Get
        Set(value As UInteger)
            SetField(_OperationTime, value)
        End Set
    End Property
End Class

Public Class IncidenceGroup
    Inherits GenIOItem

    ''' <summary>
    ''' Each setter goes through SetField, so a grid is told only when the number actually changes.
    ''' </summary>
    Private _Value As UInteger
    Public Property Value As UInteger
        Get
            Return _Value
        End Get
        Set(value As UInteger)
            SetField(_Value, value)
        End Set
    End Property
End Class

Public Class Counter
    Inherits GenIOItem

    ''' <summary>
    ''' Partial and Total are separate fields, each raising its own change event, so updating one
    ''' leaves the other untouched.
    ''' </summary>
    Private _Partial As UInteger
    Public Property [Partial] As UInteger
        Get
            Return _Partial
        End Get
        Set(value As UInteger)
            SetField(_Partial, value)
        End Set
    End Property
    Private _Total As UInteger
    Public Property Total As UInteger
        Get
            Return _Total
        End Get
        Set(value As UInteger)
            SetField(_Total, value)
        End Set
    End Property
End Class

''' <summary>A slave board behind the bridge, by its name.</summary>
Public Class SlaveDevice
    Inherits GenIOItem
End Class

''' <summary>The type of the custom views' list.</summary>
Public Class GenIOView
End Class

''' <summary>The board refused a frame: it answered CMD Or &amp;H80 with this error byte.</summary>
Public Class BoardRefusedException
    Inherits IOException

    ''' <summary>
    ''' This is the DATA byte that followed the refused CMD in the board's answer.
    ''' </summary>
    Public ReadOnly Property ErrorCode As Byte

    Public Sub New(code As Byte)
        ' The message shows the code as a decimal number.
        MyBase.New($"The board refused the request (error {code})")
        ErrorCode = code
    End Sub
End Class
