''' <summary>One parameter of a board profile, edited in the parameters window.</summary>
Public Class GenIOParameter
    Implements INotifyPropertyChanged

    Public Enum DATA_TYPES
        [BYTE]
        UINT16
        UINT32
        [SByte]
        INT16
        INT32
        FLOAT
        TEXT
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Description As String
    Public Property DataType As DATA_TYPES
    Public Property MinValue As Double
    Public Property MaxValue As Double
    Public Property Index As Integer
    ''' <summary>The size of a TEXT parameter in bytes.</summary>
    Public Property MaxLength As Integer

    Private _Value As Object
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            _Value = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Value)))
        End Set
    End Property

    ''' <summary>The number of bytes the parameter takes in the profile.</summary>
    Friend ReadOnly Property Size As Integer
        Get
            Select Case DataType
                Case DATA_TYPES.BYTE, DATA_TYPES.SByte
                    Return 1
                Case DATA_TYPES.UINT16, DATA_TYPES.INT16
                    Return 2
                Case DATA_TYPES.TEXT
                    Return MaxLength
                Case Else
                    Return 4
            End Select
        End Get
    End Property

    ''' <summary>True when the value is a number inside MinValue..MaxValue, or a text that fits.</summary>
    Friend ReadOnly Property IsInRange As Boolean
        Get
            If DataType = DATA_TYPES.TEXT Then Return If(CStr(Value), "").Length <= MaxLength
            Dim n As Double
            Return IsNumber(n) AndAlso n >= MinValue AndAlso n <= MaxValue
        End Get
    End Property

    Private Function IsNumber(ByRef n As Double) As Boolean
        Return Double.TryParse(Convert.ToString(Value), n)
    End Function

    ''' <summary>Brings an edited value back inside MinValue..MaxValue, or a text within MaxLength.</summary>
    Public Sub OnLostFocus()
        If IsInRange Then Return
        Dim n As Double
        If DataType = DATA_TYPES.TEXT Then
            Value = CStr(Value).Substring(0, MaxLength)
        ElseIf IsNumber(n) AndAlso n > MaxValue Then
            Value = MaxValue
        Else
            Value = MinValue
        End If
    End Sub

    Public Sub Clear()
        Value = If(DataType = DATA_TYPES.TEXT, CObj(""), MinValue)
    End Sub
End Class
