Imports System.Security.Cryptography
Imports GenIOBoard

''' <summary>The firmware window's Upload and Partial Upload, run as the window chains them.</summary>
Public Class FirmwareTests
    ''' <summary>
    ''' Builds an image that starts with the ASCII progId and continues with bytes counting 0 to 250
    ''' and wrapping. With an 8-character progId the total is exactly length: Image("GENIO001", 600)
    ''' gives 8 + 592 = 600 bytes.
    ''' </summary>
    Private Shared Function Image(progId As String, length As Integer) As Byte()
        Return Text.Encoding.ASCII.GetBytes(progId).Concat(Enumerable.Range(0, length - 8).Select(Function(i) CByte(i Mod 251))).ToArray()
    End Function

    ''' <summary>ReadMicro, then, on OnMicroChanged, EnterProgMode; returns when both runs have finished.</summary>
    Private Shared Function Upload(tb As TestBoard, up As UploadFirmwareProcess, chosenFile As String) As List(Of Integer)
        Dim progress As New List(Of Integer)
        ' There is one signal for each finished run: the ReadMicro run and the EnterProgMode run
        ' it triggers. The IsSet check stops a further finish from calling Signal on a countdown
        ' already at zero, which would throw.
        Dim runs As New CountdownEvent(2)
        AddHandler up.OnProcessFinished, Sub(s) If Not runs.IsSet Then runs.Signal()
        AddHandler up.OnMicroChanged, Sub(s, micro)
                                          ' The second run is started from inside the micro
                                          ' notification, so the upload begins only after
                                          ' ReadMicro has reported a micro.
                                          up.State = UploadFirmwareProcess.FIRMWARE_STATES.EnterProgMode
                                          up.Start()
                                      End Sub
        ' Each Progress change is recorded, so the callers can check both the final value and how
        ' many steps the upload took.
        AddHandler up.PropertyChanged, Sub(s, e) If e.PropertyName = "Progress" Then progress.Add(up.Progress)
        up.SetFileName(chosenFile, CInt(New FileInfo(chosenFile).Length))
        up.State = UploadFirmwareProcess.FIRMWARE_STATES.ReadMicro
        up.Start()
        ' The test fails if the two runs have not both finished within 10 seconds.
        Assert.True(runs.Wait(10000))
        Return progress
    End Function

    <Fact>
    Public Sub ReadMicroTellsTheBoardsMicro()
        Using tb As New TestBoard(Sub(b) b.Micro = Signer.ARQUITECTURES.STM32H7)
            Dim up As New UploadFirmwareProcess(tb.Device()) With {.State = UploadFirmwareProcess.FIRMWARE_STATES.ReadMicro}
            Dim told As Signer.ARQUITECTURES = Signer.ARQUITECTURES.MICRO_UNKNOWN
            AddHandler up.OnMicroChanged, Sub(s, micro) told = micro
            TestBoard.RunToEnd(up)
            ' The handler writes told, so the test waits for the value instead of reading it
            ' straight after the run.
            TestBoard.WaitFor(Function() told = Signer.ARQUITECTURES.STM32H7)
            ' The extension depends on the micro: STM32H7 maps to something other than ".bin",
            ' while STM32F4 maps to ".bin".
            Assert.NotEqual(".bin", Signer.TargetExtension(told))
            Assert.Equal(".bin", Signer.TargetExtension(Signer.ARQUITECTURES.STM32F4))
            ' With the board away the connect fails: the run still finishes, and tells no micro.
            tb.Board.Stop()
            told = Signer.ARQUITECTURES.MICRO_UNKNOWN
            TestBoard.RunToEnd(up)
            ' The pause gives a late OnMicroChanged time to arrive before the test asserts that
            ' none came.
            Thread.Sleep(200)
            Assert.Equal(GenIOProcess.PROCESS_STATE.ProcessError, up.Status)
            Assert.Equal(Signer.ARQUITECTURES.MICRO_UNKNOWN, told)
        End Using
    End Sub

    <Fact>
    Public Sub FullUploadLeavesTheImageOnTheBoard()
        Using tb As New TestBoard
            Dim file = Path.Combine(tb.Folder, "fw.bin")
            IO.File.WriteAllBytes(file, Image("GENIO001", 600))
            Dim up As New UploadFirmwareProcess(tb.Device())
            Dim progress = Upload(tb, up, file)
            ' The whole file, progId header included, must end up on the board byte for byte.
            Assert.Equal(IO.File.ReadAllBytes(file), tb.Board.Firmware)
            Assert.Equal(100, progress.Last())
            ' More than three progress reports show that the 600 bytes went over in several steps,
            ' ending at 100.
            Assert.True(progress.Count > 3)
            Assert.Equal("Firmware of 600 bytes stored, the board restarts", up.ResetMessage)
        End Using
    End Sub

    <Fact>
    Public Sub WrongProgIdIsRefusedUnlessItIsNotSent()
        Using tb As New TestBoard
            Dim file = Path.Combine(tb.Folder, "fw.bin")
            IO.File.WriteAllBytes(file, Image("OTHER001", 300))
            Dim up As New UploadFirmwareProcess(tb.Device())
            Upload(tb, up, file)
            ' The image header reads "OTHER001", so the run flags a bad progId, writes nothing and
            ' leaves ResetMessage empty.
            Assert.True(up.IsBadProgId)
            Assert.Empty(tb.Board.Firmware)
            Assert.Equal("", up.ResetMessage)
            ' With the flag cleared and SendProgId off, rerunning only EnterProgMode skips the
            ' progId check and stores the same file.
            up.IsBadProgId = False
            up.SendProgId = False
            up.State = UploadFirmwareProcess.FIRMWARE_STATES.EnterProgMode
            TestBoard.RunToEnd(up)
            Assert.False(up.IsBadProgId)
            Assert.Equal(IO.File.ReadAllBytes(file), tb.Board.Firmware)
        End Using
    End Sub

    <Fact>
    Public Sub PartialUploadWritesOnlyTheListedSections()
        Using tb As New TestBoard
            Dim file = Path.Combine(tb.Folder, "fw.bin")
            Dim bytes = Image("GENIO001", 600)
            IO.File.WriteAllBytes(file, bytes)
            ' Boot covers bytes 0 to 15. App starts at 300 with Length 400, but the file ends at
            ' 600, so only 300 bytes are sent: 16 + 300 = 316, as the reset message states.
            GenIOLib.Section.Save({New GenIOLib.Section With {.Name = "Boot", .Start = 0, .Length = 16}, New GenIOLib.Section With {.Name = "App", .Start = 300, .Length = 400}})
            Dim up As New UploadFirmwareProcess(tb.Device()) With {.IsPartialTelecarga = True}
            Upload(tb, up, file)
            Assert.Equal("Firmware of 316 bytes stored, the board restarts", up.ResetMessage)
            Assert.Equal(bytes.Take(16), tb.Board.Firmware.Take(16))
            ' The 284 bytes from 16 to 299 lie outside both sections and read 0xFF, meaning they
            ' were never written.
            Assert.All(tb.Board.Firmware.Skip(16).Take(284), Sub(b) Assert.Equal(&HFF, b))
            Assert.Equal(bytes.Skip(300), tb.Board.Firmware.Skip(300))
        End Using
    End Sub

    <Fact>
    Public Sub SignatureHoldsOnlyForTheUntamperedFile()
        Dim file = Path.GetTempFileName()
        Dim body = Image("GENIO001", 100)
        ' The signature is the SHA-256 of the app type byte, the architecture byte and the body,
        ' appended after the body. Checking it as BOOTLOADER changes the first hashed byte, so the
        ' match fails.
        Dim hash = SHA256.HashData(New Byte() {Signer.APP_TYPES.APP, Signer.ARQUITECTURES.STM32H7}.Concat(body).ToArray())
        IO.File.WriteAllBytes(file, body.Concat(hash).ToArray())
        Assert.Equal(Signer.ERRORES.SIN_ERROR, Signer.ValidateSignature(Signer.APP_TYPES.APP, Signer.ARQUITECTURES.STM32H7, file))
        Assert.NotEqual(Signer.ERRORES.SIN_ERROR, Signer.ValidateSignature(Signer.APP_TYPES.BOOTLOADER, Signer.ARQUITECTURES.STM32H7, file))
        ' Flipping the low bit of one body byte while keeping the old hash must make validation
        ' fail.
        body(50) = CByte(body(50) Xor 1)
        IO.File.WriteAllBytes(file, body.Concat(hash).ToArray())
        Assert.NotEqual(Signer.ERRORES.SIN_ERROR, Signer.ValidateSignature(Signer.APP_TYPES.APP, Signer.ARQUITECTURES.STM32H7, file))
        IO.File.Delete(file)
    End Sub
End Class
