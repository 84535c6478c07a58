Imports System.Xml.Serialization

''' <summary>A user of the program; Users.xml in the program's folder keeps the list.</summary>
Public Class GenIOUser
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Guest is 0, then OPERATOR 1, Default 2 and Admin 3; TestModes offers extra modes only at
    ''' Default and Admin.
    ''' </summary>
    Public Enum USER_LEVELS
        Guest = 0
        [OPERATOR]
        [Default]
        Admin
    End Enum

    ''' <summary>
    ''' LoadUsers fills this list and SaveUsers writes it out; AddUser changes only the list in
    ''' memory until SaveUsers runs.
    ''' </summary>
    Public Shared Property Users As New ObservableCollection(Of GenIOUser)
    ''' <summary>A guest until IsValid finds a user of that name and password.</summary>
    Public Shared Property ActiveUser As New GenIOUser With {.Name = "Guest", .Level = USER_LEVELS.Guest}

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
        End Set
    End Property

    Public Property Password As String

    ''' <summary>
    ''' New users start at Default, so a user read from the file without a level also gets Default.
    ''' </summary>
    Private _Level As USER_LEVELS = USER_LEVELS.Default
    Public Property Level As USER_LEVELS
        Get
            Return _Level
        End Get
        Set(value As USER_LEVELS)
            _Level = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Level)))
        End Set
    End Property

    Private Shared ReadOnly Property FileName As String
        Get
            Return AppFolder & "Users.xml"
        End Get
    End Property

    ''' <summary>
    ''' The serializer is built once and shared; the file holds a single List(Of GenIOUser)
    ''' containing each user's public properties.
    ''' </summary>
    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(List(Of GenIOUser)))

    Public Shared Sub LoadUsers()
        ' The list is cleared first, so a missing file leaves no users, and IsValid then finds no
        ' match.
        Users.Clear()
        If Not File.Exists(FileName) Then Return
        Using reader = File.OpenRead(FileName)
            For Each u In CType(Serializer.Deserialize(reader), List(Of GenIOUser))
                Users.Add(u)
            Next
        End Using
    End Sub

    Public Shared Sub SaveUsers()
        Using writer = File.Create(FileName)
            ' File.Create truncates, so the file is replaced by the current list.
            Serializer.Serialize(writer, Users.ToList())
        End Using
    End Sub

    Public Shared Sub AddUser(user As GenIOUser)
        Users.Add(user)
    End Sub

    Public Function Clone() As GenIOUser
        ' Clone gives a new user with the three values and no PropertyChanged handlers attached.
        Return New GenIOUser With {.Name = Name, .Password = Password, .Level = Level}
    End Function

    ''' <summary>True, and that user becomes the active one, when a user has this name and password.</summary>
    Public Function IsValid() As Boolean
        If String.IsNullOrEmpty(Name) Then Return False
        ' When two entries share a name and password, the first one in Users wins.
        Dim found = Users.FirstOrDefault(Function(u) u.Name = Name AndAlso u.Password = Password)
        If found Is Nothing Then Return False
        ' ActiveUser becomes the entry from Users, not this object, so later edits to that entry
        ' show in ActiveUser.
        ActiveUser = found
        Return True
    End Function
End Class

''' <summary>The test modes that the active user may run.</summary>
Public Module TestModes
    ''' <summary>
    ''' The modes joined with commas when Availables was last read; it is Nothing before the first
    ''' read, so Updated starts out True.
    ''' </summary>
    Private LastRead As String

    Private Function ForActiveUser() As List(Of String)
        ' ClosedLoop is offered at every level, so Guest and OPERATOR get only that mode.
        Dim modes As New List(Of StatusProcess.STATUS_MODE) From {StatusProcess.STATUS_MODE.ClosedLoop}
        Select Case GenIOUser.ActiveUser.Level
            Case GenIOUser.USER_LEVELS.Default
                modes.Add(StatusProcess.STATUS_MODE.AutomaticTest)
            Case GenIOUser.USER_LEVELS.Admin
                modes.Add(StatusProcess.STATUS_MODE.OpenLoop)
                modes.Add(StatusProcess.STATUS_MODE.AutomaticTest)
        End Select
        Return modes.Select(Function(m) m.ToString()).ToList()
    End Function

    Public ReadOnly Property Availables As List(Of String)
        Get
            Dim modes = ForActiveUser()
            LastRead = String.Join(",", modes)
            Return modes
        End Get
    End Property

    ''' <summary>True when the list has changed since Availables was last read.</summary>
    Public ReadOnly Property Updated As Boolean
        Get
            ' This recomputes the list for the current ActiveUser. A login from Guest
            ' ("ClosedLoop") to Admin ("ClosedLoop,OpenLoop,AutomaticTest") makes it True until
            ' Availables is read again.
            Return String.Join(",", ForActiveUser()) <> LastRead
        End Get
    End Property
End Module
