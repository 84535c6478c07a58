''' <summary>
''' Reads and writes parameter values in a profile image: numbers little-endian, texts padded
''' with NUL to their length.
''' </summary>
Public Module ParametersEvaluator
    ''' <summary>
    ''' Code page 28591 is ISO-8859-1. It maps each byte to one character and back, so a text field
    ''' of n bytes reads as n characters and writes back as the same n bytes.
    ''' </summary>
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    ''' <summary>
    ''' Copies count bytes starting at index. GetRange throws when the range runs past the end of
    ''' the list, so a short image fails here instead of being read short.
    ''' </summary>
    Private Function Slice(bytes As List(Of Byte), index As Integer, count As Integer) As Byte()
        Return bytes.GetRange(index, count).ToArray()
    End Function

    Public Function GetByte(bytes As List(Of Byte), index As Integer) As Byte
        Return bytes(index)
    End Function
    Public Function GetSByte(bytes As List(Of Byte), index As Integer) As SByte
        ' Reads the byte as two's complement: 200 gives 200 - 256 = -56, and 127 stays 127.
        Return CSByte(If(bytes(index) > 127, CInt(bytes(index)) - 256, bytes(index)))
    End Function
    Public Function GetUInt16(bytes As List(Of Byte), index As Integer) As UShort
        ' BitConverter uses the machine's byte order, which is little-endian on the usual .NET
        ' platforms. The Set methods use the same order, so a value written and read back is
        ' unchanged.
        Return BitConverter.ToUInt16(Slice(bytes, index, 2), 0)
    End Function
    Public Function GetInt16(bytes As List(Of Byte), index As Integer) As Short
        Return BitConverter.ToInt16(Slice(bytes, index, 2), 0)
    End Function
    Public Function GetUint32(bytes As List(Of Byte), index As Integer) As UInteger
        Return BitConverter.ToUInt32(Slice(bytes, index, 4), 0)
    End Function
    Public Function GetInt32(bytes As List(Of Byte), index As Integer) As Integer
        Return BitConverter.ToInt32(Slice(bytes, index, 4), 0)
    End Function
    Public Function GetFloat(bytes As List(Of Byte), index As Integer) As Single
        Return BitConverter.ToSingle(Slice(bytes, index, 4), 0)
    End Function
    ''' <summary>The text up to its first NUL.</summary>
    Public Function GetText(bytes As List(Of Byte), index As Integer, length As Integer) As String
        ' Splitting at the first NUL drops the padding: "AB" followed by three zero bytes gives
        ' "AB". A field filled to its full length has no NUL and comes back whole.
        Return Latin1.GetString(Slice(bytes, index, length)).Split(ChrW(0))(0)
    End Function

    Public Sub SetByte(value As Object, bytes As List(Of Byte))
        bytes.Add(CByte(value))
    End Sub
    Public Sub SetSByte(value As Object, bytes As List(Of Byte))
        ' SByte And Integer widens to Integer, so -56 And &HFF gives 200, which fits in a Byte.
        bytes.Add(CByte(CSByte(value) And &HFF))
    End Sub
    Public Sub SetUInt16(value As Object, bytes As List(Of Byte))
        bytes.AddRange(BitConverter.GetBytes(CUShort(value)))
    End Sub
    Public Sub SetInt16(value As Object, bytes As List(Of Byte))
        bytes.AddRange(BitConverter.GetBytes(CShort(value)))
    End Sub
    Public Sub SetUInt32(value As Object, bytes As List(Of Byte))
        bytes.AddRange(BitConverter.GetBytes(CUInt(value)))
    End Sub
    Public Sub SetInt32(value As Object, bytes As List(Of Byte))
        bytes.AddRange(BitConverter.GetBytes(CInt(value)))
    End Sub
    Public Sub SetFloat(value As Object, bytes As List(Of Byte))
        bytes.AddRange(BitConverter.GetBytes(CSng(value)))
    End Sub
    Public Sub SetText(value As Object, length As Integer, bytes As List(Of Byte))
        ' A Nothing value is written as empty text, which becomes length zero bytes.
        Dim text = Latin1.GetBytes(If(CStr(value), ""))
        ' Text longer than the field is cut: with length 5, "ABCDEFG" writes "ABCDE".
        bytes.AddRange(text.Take(length))
        ' Pads the rest with zeros, and Max keeps the count at zero when the text was cut. With
        ' length 5, "AB" writes A, B and three zeros.
        bytes.AddRange(Enumerable.Repeat(CByte(0), Math.Max(0, length - text.Length)))
    End Sub

    ''' <summary>Appends the parameter's value with its type's size.</summary>
    Friend Sub SetValue(p As GenIOParameter, bytes As List(Of Byte))
        ' The bytes appended here must add up to p.Size, which ParametersProcess uses to step
        ' through the image when reading. A DataType outside these cases appends nothing.
        Select Case p.DataType
            Case GenIOParameter.DATA_TYPES.SByte : SetSByte(p.Value, bytes)
            Case GenIOParameter.DATA_TYPES.BYTE : SetByte(p.Value, bytes)
            Case GenIOParameter.DATA_TYPES.UINT16 : SetUInt16(p.Value, bytes)
            Case GenIOParameter.DATA_TYPES.UINT32 : SetUInt32(p.Value, bytes)
            Case GenIOParameter.DATA_TYPES.INT16 : SetInt16(p.Value, bytes)
            Case GenIOParameter.DATA_TYPES.INT32 : SetInt32(p.Value, bytes)
            Case GenIOParameter.DATA_TYPES.FLOAT : SetFloat(p.Value, bytes)
            Case GenIOParameter.DATA_TYPES.TEXT : SetText(p.Value, p.MaxLength, bytes)
        End Select
    End Sub

    ''' <summary>
    ''' Reads at index without moving it, so the caller must add p.Size. Any DataType not listed
    ''' here, TEXT included, is read as text of MaxLength bytes.
    ''' </summary>
    Friend Function GetValue(p As GenIOParameter, bytes As List(Of Byte), index As Integer) As Object
        Select Case p.DataType
            Case GenIOParameter.DATA_TYPES.SByte : Return GetSByte(bytes, index)
            Case GenIOParameter.DATA_TYPES.BYTE : Return GetByte(bytes, index)
            Case GenIOParameter.DATA_TYPES.UINT16 : Return GetUInt16(bytes, index)
            Case GenIOParameter.DATA_TYPES.UINT32 : Return GetUint32(bytes, index)
            Case GenIOParameter.DATA_TYPES.INT16 : Return GetInt16(bytes, index)
            Case GenIOParameter.DATA_TYPES.INT32 : Return GetInt32(bytes, index)
            Case GenIOParameter.DATA_TYPES.FLOAT : Return GetFloat(bytes, index)
            Case Else : Return GetText(bytes, index, p.MaxLength)
        End Select
    End Function
End Module
