''' <summary>
''' Reads the profile's parameters from the board or writes them to it: 30 bytes of info text,
''' then the values in Index order (the layout of the BIN file).
''' </summary>
Public Class ParametersProcess
    Inherits GenIOProcess

    Public Enum OPERATIONS
        READ
        WRITE
    End Enum

    Private Const InfoLength As Integer = 30
    Private ReadOnly Protocol As GenIODevice.PROTOCOL_TYPES

    Public Property Operation As OPERATIONS
    ''' <summary>The bytes of the parameters, without the info text.</summary>
    Public Property ProfileLength As Integer
    ''' <summary>After a write, have the board store the parameters and wait until it has.</summary>
    Public Property AwaitWriteOnDevice As Boolean
    ''' <summary>True once the values came from the board or from a file.</summary>
    Public Property HasReceived As Boolean
    Public ReadOnly Property ErrorList As New List(Of String)

    Public Sub New(device As GenIODevice, protocolType As GenIODevice.PROTOCOL_TYPES)
        MyBase.New(device)
        Protocol = protocolType
    End Sub

    Protected Overrides Sub Work()
        ErrorList.Clear()
        ' GENIO_PARS moves the whole profile in one frame, GENIO_PARSB in frames of MaxChunk.
        Dim chunk = If(Protocol = GenIODevice.PROTOCOL_TYPES.GENIO_PARS, ProfileLength + InfoLength, GenIODevice.MaxChunk)
        Dim ordered = Dev.Parameters.OrderBy(Function(q) q.Index).ToList()
        If Operation = OPERATIONS.READ Then
            Dim bytes = Dev.Read(GenIODevice.AREAS.PARS, 0, ProfileLength + InfoLength, chunk).ToList()
            Dev.ParametersInfo = ParametersEvaluator.GetText(bytes, 0, InfoLength)
            Dim index = InfoLength
            For Each p In ordered
                p.Value = ParametersEvaluator.GetValue(p, bytes, index)
                index += p.Size
            Next
            HasReceived = True
            Log.Info("Parameters read from the board")
        Else
            For Each p In ordered.Where(Function(q) Not q.IsInRange)
                ErrorList.Add($"{p.Description}: {p.Value} is outside {p.MinValue}..{p.MaxValue}")
            Next
            If ErrorList.Count > 0 Then Return
            Dim bytes As New List(Of Byte)
            ParametersEvaluator.SetText(Dev.ParametersInfo, InfoLength, bytes)
            For Each p In ordered
                ParametersEvaluator.SetValue(p, bytes)
            Next
            Dev.Write(GenIODevice.AREAS.PARS, 0, bytes, chunk)
            If AwaitWriteOnDevice Then Dev.Exec(GenIODevice.OPS.STORE_PARS)
            Log.Info("Parameters written to the board")
        End If
    End Sub
End Class
