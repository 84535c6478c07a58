Imports System.Security.Cryptography
Imports T = GenIOLib.GenIOParameter.DATA_TYPES

''' <summary>The parameters window: profiles written to and read from the board, BIN and GSU files, the editors.</summary>
Public Class ParametersTests
    ''' <summary>A profile as LoadParameters builds it, and its ProfileLength.</summary>
    Private Shared Function Profile(dev As GenIODevice, textLength As Integer) As Integer
        ' Each tuple holds a data type, its minimum, its maximum and a starting value inside that
        ' range. The text entry's range is unused.
        Dim specs = {(T.BYTE, 0.0, 255.0, CObj(200)), (T.SByte, -100.0, 100.0, CObj(-7)), (T.UINT16, 0.0, 60000.0, CObj(54321)),
                     (T.INT16, -30000.0, 30000.0, CObj(-1234)), (T.UINT32, 0.0, 4000000000.0, CObj(3000000000UI)),
                     (T.INT32, -100000.0, 100000.0, CObj(-99999)), (T.FLOAT, -10.0, 10.0, CObj(1.25F)), (T.TEXT, 0.0, 0.0, CObj("pump"))}
        For i = 0 To specs.Length - 1
            ' Index runs from 8 down to 1, so the board's index order is the reverse of the list
            ' order.
            Dim p As New GenIOParameter With {.Description = $"P{i}", .DataType = specs(i).Item1, .MinValue = specs(i).Item2, .MaxValue = specs(i).Item3, .Index = specs.Length - i, .Value = specs(i).Item4}
            If p.DataType = T.TEXT Then p.MaxLength = textLength
            dev.Parameters.Add(p)
        Next
        ' The byte sizes of the types are summed in list order. With textLength 10, this gives
        ' 1+1+2+2+4+4+4+10 = 28 bytes.
        Return 1 + 1 + 2 + 2 + 4 + 4 + 4 + textLength
    End Function

    ''' <summary>
    ''' The two protocols take profiles of 28 and 268 bytes, with the text sized 10 and 250
    ''' respectively.
    ''' </summary>
    <Theory>
    <InlineData(GenIODevice.PROTOCOL_TYPES.GENIO_PARS, 10)>
    <InlineData(GenIODevice.PROTOCOL_TYPES.GENIO_PARSB, 250)>
    Public Sub WrittenProfileIsReadBack(protocol As GenIODevice.PROTOCOL_TYPES, textLength As Integer)
        Using tb As New TestBoard
            Dim dev = tb.Device()
            ' With AwaitWriteOnDevice, the write process waits for the board to confirm the write.
            Dim pars As New ParametersProcess(dev, protocol) With {.ProfileLength = Profile(dev, textLength), .AwaitWriteOnDevice = True, .Operation = ParametersProcess.OPERATIONS.WRITE}
            dev.ParametersInfo = "admin#16/12/26 10:00:00"
            Dim written = dev.Parameters.Select(Function(p) p.Value).ToList()
            TestBoard.RunToEnd(pars)
            Assert.Empty(pars.ErrorList)
            ' The info string is 23 characters, and the board stores it as ASCII at the start of
            ' its parameter area.
            Assert.Equal("admin#16/12/26 10:00:00", Text.Encoding.ASCII.GetString(tb.Board.StoredParameters, 0, 23))
            ' Values and info are wiped so that everything checked afterwards must come from the
            ' read.
            dev.Parameters.ForEach(Sub(p) p.Clear())
            dev.ParametersInfo = Nothing
            pars.Operation = ParametersProcess.OPERATIONS.READ
            TestBoard.RunToEnd(pars)
            Assert.True(pars.HasReceived)
            Assert.Equal("admin#16/12/26 10:00:00", dev.ParametersInfo)
            ' Text values are mapped to 0 so that both sides compare as numbers. The text itself
            ' is checked on its own on the next line.
            Assert.Equal(written.Select(Function(v) CDbl(If(TypeOf v Is String, 0, v))), dev.Parameters.Select(Function(p) CDbl(If(TypeOf p.Value Is String, 0, p.Value))))
            Assert.Equal("pump", CStr(dev.Parameters.Last().Value))
        End Using
    End Sub

    <Fact>
    Public Sub ValueOutOfRangeIsListedAndNothingIsWritten()
        Using tb As New TestBoard
            Dim dev = tb.Device()
            Dim pars As New ParametersProcess(dev, GenIODevice.PROTOCOL_TYPES.GENIO_PARS) With {.ProfileLength = Profile(dev, 10), .Operation = ParametersProcess.OPERATIONS.WRITE}
            dev.ParametersInfo = "info"
            ' Parameters(1) is the SByte entry, whose range is -100..100, so 101 is out.
            ' Parameters(6) is the FLOAT entry, and "x" is not a number.
            dev.Parameters(1).Value = 101
            dev.Parameters(6).Value = "x"
            TestBoard.RunToEnd(pars)
            ' Errors take the form "Pn: value is outside min..max". They are sorted because their
            ' order in ErrorList is not asserted.
            Assert.Equal({"P1: 101 is outside -100..100", "P6: x is outside -10..10"}, pars.ErrorList.OrderBy(Function(e) e).ToArray())
            pars.Operation = ParametersProcess.OPERATIONS.READ
            TestBoard.RunToEnd(pars)
            ' The info reads back empty, showing that the rejected write stored nothing on the
            ' board.
            Assert.Equal("", dev.ParametersInfo)
        End Using
    End Sub

    <Fact>
    Public Sub BinImageOfEveryTypeReadsBack()
        Dim bytes As New List(Of Byte)
        ' Text is padded or cut to the given width. This width of 30 puts the next value at offset
        ' 30.
        ParametersEvaluator.SetText("admin#info", 30, bytes)
        ParametersEvaluator.SetSByte(-128, bytes)
        ParametersEvaluator.SetByte(255, bytes)
        ParametersEvaluator.SetUInt16(65535, bytes)
        ParametersEvaluator.SetUInt32(4294967295UI, bytes)
        ParametersEvaluator.SetInt16(-32768, bytes)
        ParametersEvaluator.SetInt32(-2147483648, bytes)
        ParametersEvaluator.SetFloat(-1.5F, bytes)
        ParametersEvaluator.SetText("too long for it", 8, bytes)
        ' The offsets follow from the sizes: text 0–29, SByte 30, Byte 31, UInt16 32, UInt32 34,
        ' Int16 38, Int32 40, Float 44 and text 48–55, 56 bytes in all.
        Assert.Equal(30 + 1 + 1 + 2 + 4 + 2 + 4 + 4 + 8, bytes.Count)
        ' The float is the IEEE single for -1.5, written low byte first.
        Assert.Equal(New Byte() {&H0, &H0, &HC0, &HBF}, bytes.Skip(30 + 14).Take(4).ToArray())
        Assert.Equal("admin#info", ParametersEvaluator.GetText(bytes, 0, 30))
        Assert.Equal(-128, ParametersEvaluator.GetSByte(bytes, 30))
        Assert.Equal(255, ParametersEvaluator.GetByte(bytes, 31))
        Assert.Equal(65535, ParametersEvaluator.GetUInt16(bytes, 32))
        Assert.Equal(4294967295UI, ParametersEvaluator.GetUint32(bytes, 34))
        Assert.Equal(-32768, ParametersEvaluator.GetInt16(bytes, 38))
        Assert.Equal(-2147483648, ParametersEvaluator.GetInt32(bytes, 40))
        Assert.Equal(-1.5F, ParametersEvaluator.GetFloat(bytes, 44))
        ' The 15-character text was written into an 8-byte field, so only its first 8 characters
        ' come back.
        Assert.Equal("too long", ParametersEvaluator.GetText(bytes, 48, 8))
    End Sub

    <Fact>
    Public Sub GsuFileDecryptsOnlyWithItsPassword()
        Dim folder = Directory.CreateTempSubdirectory("genio").FullName
        Dim plain = Path.Combine(folder, "p.gsuo")
        File.WriteAllText(plain, "admin#16/12/26" & vbCrLf & "12345" & vbCrLf)
        ' Crypter.EncryptFile writes the encrypted copy beside the plain file, with a "c" appended
        ' to the name.
        Crypter.EncryptFile(plain, plain & "c", "secret")
        Assert.NotEqual(File.ReadAllBytes(plain), File.ReadAllBytes(plain & "c"))
        Crypter.DecryptFile(plain & "c", Path.Combine(folder, "back"), "secret")
        Assert.Equal(File.ReadAllText(plain), File.ReadAllText(Path.Combine(folder, "back")))
        ' ThrowsAny accepts CryptographicException or any type derived from it when the password
        ' is wrong.
        Assert.ThrowsAny(Of CryptographicException)(Sub() Crypter.DecryptFile(plain & "c", Path.Combine(folder, "bad"), "wrong"))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub EditedValuesComeBackInRangeAndClear()
        ' The value starts as typed text. OnLostFocus turns it into a number and checks it against
        ' MinValue..MaxValue.
        Dim number As New GenIOParameter With {.DataType = T.INT16, .MinValue = -5, .MaxValue = 50, .Value = "80"}
        number.OnLostFocus()
        ' 80 is above the maximum of 50, so it is clamped and stored as the Double 50.0.
        Assert.Equal(50.0, number.Value)
        number.Value = "-9"
        number.OnLostFocus()
        Assert.Equal(-5.0, number.Value)
        number.Value = "abc"
        number.OnLostFocus()
        ' A non-number leaves -5.0, which here is both the previous value and the minimum.
        Assert.Equal(-5.0, number.Value)
        number.Value = "7"
        number.OnLostFocus()
        ' An in-range entry is left as the string typed, not converted.
        Assert.Equal("7", CStr(number.Value))
        number.Clear()
        ' Clear on a number sets it to MinValue.
        Assert.Equal(-5.0, number.Value)
        Dim text As New GenIOParameter With {.DataType = T.TEXT, .MaxLength = 4, .Value = "abcdef"}
        text.OnLostFocus()
        ' OnLostFocus cuts text to MaxLength, here 4 characters.
        Assert.Equal("abcd", CStr(text.Value))
        text.Clear()
        Assert.Equal("", CStr(text.Value))
    End Sub
End Class
