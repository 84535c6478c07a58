''' <summary>A range of the firmware image that a partial upload writes; Sections.txt holds "Name;Start;Length" lines.</summary>
Public Class Section
    Public Property Name As String
    Public Property Start As Integer
    Public Property Length As Integer

    Private Shared ReadOnly Property FileName As String
        Get
            Return AppFolder & "Sections.txt"
        End Get
    End Property

    Public Shared Function Load() As List(Of Section)
        ' A missing file gives no sections, so a partial upload then writes nothing.
        If Not File.Exists(FileName) Then Return New List(Of Section)
        ' Blank lines are skipped. Every other line needs three ;-separated fields with whole
        ' numbers in the last two, or the load throws.
        Return File.ReadAllLines(FileName).Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split(";"c)) _
            .Select(Function(f) New Section With {.Name = f(0), .Start = CInt(f(1)), .Length = CInt(f(2))}).ToList()
    End Function

    Public Shared Sub Save(sections As IEnumerable(Of Section))
        ' Writes the same form that Load parses.
        File.WriteAllLines(FileName, sections.Select(Function(s) $"{s.Name};{s.Start};{s.Length}"))
    End Sub
End Class
