''' <summary>
''' Uploads firmware: ReadMicro reads the board's micro and raises OnMicroChanged; EnterProgMode
''' sends the prog id, writes the image for that micro (or only its sections) and ends programming.
''' </summary>
Public Class UploadFirmwareProcess
    Inherits GenIOProcess

    Public Enum FIRMWARE_STATES
        ReadMicro
        EnterProgMode
        Uploading
        EndProgMode
    End Enum

    Private Const ProgIdLength As Integer = 8
    ''' <summary>
    ''' ErrorCode of the BoardRefusedException with which the board rejects the prog id.
    ''' </summary>
    Private Const BAD_PROG_ID As Byte = 1

    Public Event OnMicroChanged(Sender As Object, Micro As Signer.ARQUITECTURES)

    Public Property State As FIRMWARE_STATES
    Public Property IsPartialTelecarga As Boolean
    Public Property IsBadProgId As Boolean
    Public Property SendProgId As Boolean = True
    Public Property ResetMessage As String = ""

    Private _Progress As Integer
    Public Property Progress As Integer
        Get
            Return _Progress
        End Get
        Private Set(value As Integer)
            _Progress = value
            Notify()
        End Set
    End Property

    Private FileName As String
    Private Micro As Signer.ARQUITECTURES
    ''' <summary>
    ''' Set only by a ReadMicro run, so Finished raises OnMicroChanged for that run alone.
    ''' </summary>
    Private MicroRead As Boolean

    Public Sub New(device As GenIODevice)
        MyBase.New(device)
    End Sub

    ''' <summary>The chosen file; the upload takes the file of that name with the micro's extension.</summary>
    Public Sub SetFileName(name As String, size As Integer?)
        FileName = name
    End Sub

    Protected Overrides Sub Work()
        ' Cleared first, so only an upload that reaches END_PROG leaves a message.
        ResetMessage = ""
        If State = FIRMWARE_STATES.ReadMicro Then
            ' The first reply byte is the micro. The run ends here, and the OnMicroChanged handler
            ' starts the next step.
            Micro = CType(Dev.Exec(GenIODevice.OPS.READ_MICRO)(0), Signer.ARQUITECTURES)
            MicroRead = True
            Log.Info($"Board micro: {Micro}")
            Return
        End If
        ' Takes the chosen file with the micro's extension, so fw.bin reads fw.sbin on an STM32H7
        ' board.
        Dim image = File.ReadAllBytes(Path.ChangeExtension(FileName, Signer.TargetExtension(Micro)))
        Progress = 0
        Try
            ' The prog id is the first 8 bytes of the image. With SendProgId off, an empty
            ' argument is sent.
            Dev.Exec(GenIODevice.OPS.ENTER_PROG, If(SendProgId, image.Take(ProgIdLength).ToArray(), {}))
        Catch ex As BoardRefusedException When ex.ErrorCode = BAD_PROG_ID
            IsBadProgId = True
            Return
        End Try
        State = FIRMWARE_STATES.Uploading
        Dim ranges = If(IsPartialTelecarga,
            Section.Load().Select(Function(s) Tuple.Create(s.Start, Math.Max(0, Math.Min(s.Length, image.Length - s.Start)))).ToList(),
            New List(Of Tuple(Of Integer, Integer)) From {Tuple.Create(0, image.Length)})
        ' Max keeps the progress division valid when there is nothing to write.
        Dim total = Math.Max(1, ranges.Sum(Function(r) r.Item2))
        Dim written = 0
        Dim sum As UInteger = 0
        For Each r In ranges
            For offset = r.Item1 To r.Item1 + r.Item2 - 1 Step GenIODevice.MaxChunk
                Dim chunk = image.Skip(offset).Take(Math.Min(GenIODevice.MaxChunk, r.Item1 + r.Item2 - offset)).ToArray()
                Dev.Write(GenIODevice.AREAS.FIRMWARE, offset, chunk)
                written += chunk.Length
                ' Running byte sum, kept modulo 2^32 by the Long addition and the mask.
                sum = CUInt((sum + chunk.Sum(Function(b) CLng(b))) And UInteger.MaxValue)
                Progress = written * 100 \ total
            Next
        Next
        State = FIRMWARE_STATES.EndProgMode
        ' END_PROG gets the count of written bytes and the sum, each as four bytes. Its reply is
        ' read as ASCII.
        Dim args = BitConverter.GetBytes(CUInt(written)).Concat(BitConverter.GetBytes(sum)).ToArray()
        ResetMessage = Encoding.ASCII.GetString(Dev.Exec(GenIODevice.OPS.END_PROG, args))
        Progress = 100
        Log.Info(ResetMessage)
    End Sub

    Protected Overrides Sub Finished()
        MyBase.Finished()
        ' Raised last: its handler may start the next step while this thread ends. Only the run
        ' that read the micro raises it.
        If MicroRead Then
            MicroRead = False
            RaiseEvent OnMicroChanged(Me, Micro)
        End If
    End Sub
End Class
