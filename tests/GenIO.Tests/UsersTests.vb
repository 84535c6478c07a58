''' <summary>Start-up's users, login, test modes and saved addresses, as the windows call them.</summary>
Public Class UsersTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder and a fresh copy
    ''' of Users.xml.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("genio").FullName

    Public Sub New()
        Globals.SetEnvironment(Folder, "EN", 300, 1, New MqttSetup)
        ' Users.xml is copied from the test binaries' folder so that saves never touch the shipped
        ' file.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Users.xml"), Path.Combine(Folder, "Users.xml"))
        GenIOUser.LoadUsers()
        ' Each test starts with a Guest as the active user.
        GenIOUser.ActiveUser = New GenIOUser With {.Name = "Guest", .Level = GenIOUser.USER_LEVELS.Guest}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub ShippedAdminLogsInAndOthersDoNot()
        Assert.False(New GenIOUser With {.Name = "admin", .Password = "wrong"}.IsValid())
        Assert.False(New GenIOUser With {.Name = "", .Password = "admin"}.IsValid())
        ' Failed logins leave the active user unchanged.
        Assert.Equal("Guest", GenIOUser.ActiveUser.Name)
        Assert.True(New GenIOUser With {.Name = "admin", .Password = "admin"}.IsValid())
        ' A valid IsValid call makes that user active, here at Admin level.
        Assert.Equal(GenIOUser.USER_LEVELS.Admin, GenIOUser.ActiveUser.Level)
    End Sub

    <Fact>
    Public Sub AddedUserIsSavedLoadedAndRemoved()
        Dim form As New GenIOUser With {.Name = "ana", .Password = "pw", .Level = GenIOUser.USER_LEVELS.OPERATOR}
        ' A clone is stored, so blanking the form's name on the next line does not rename the
        ' stored user.
        GenIOUser.AddUser(form.Clone())
        form.Name = ""
        GenIOUser.SaveUsers()
        ' Saving and reloading shows that the user and level survive the XML round trip.
        GenIOUser.LoadUsers()
        Dim ana = GenIOUser.Users.Single(Function(u) u.Name = "ana")
        Assert.Equal(GenIOUser.USER_LEVELS.OPERATOR, ana.Level)
        Assert.True(New GenIOUser With {.Name = "ana", .Password = "pw"}.IsValid())
        GenIOUser.Users.Remove(ana)
        GenIOUser.SaveUsers()
        GenIOUser.LoadUsers()
        ' After removal, only the shipped admin remains.
        Assert.Equal({"admin"}, GenIOUser.Users.Select(Function(u) u.Name))
    End Sub

    <Fact>
    Public Sub EachLevelGetsItsModesAndAChangeOfUserIsUpdated()
        ' The helper sets the active user and then reads the modes allowed for that level.
        Dim modesOf = Function(level As GenIOUser.USER_LEVELS)
                          GenIOUser.ActiveUser = New GenIOUser With {.Level = level}
                          Return String.Join(",", TestModes.Availables)
                      End Function
        Assert.Equal("ClosedLoop", modesOf(GenIOUser.USER_LEVELS.Guest))
        Assert.Equal("ClosedLoop", modesOf(GenIOUser.USER_LEVELS.OPERATOR))
        Assert.Equal("ClosedLoop,AutomaticTest", modesOf(GenIOUser.USER_LEVELS.Default))
        Assert.Equal("ClosedLoop,OpenLoop,AutomaticTest", modesOf(GenIOUser.USER_LEVELS.Admin))
        ' The last call read the modes for Admin, and reading them clears Updated.
        Assert.False(TestModes.Updated)
        GenIOUser.ActiveUser = New GenIOUser With {.Level = GenIOUser.USER_LEVELS.OPERATOR}
        ' Moving from Admin to OPERATOR changes the available modes, so Updated turns true.
        Assert.True(TestModes.Updated)
        Dim unused = TestModes.Availables
        ' Reading Availables clears the flag again.
        Assert.False(TestModes.Updated)
        GenIOUser.ActiveUser = New GenIOUser With {.Level = GenIOUser.USER_LEVELS.Guest}
        ' Guest has the same modes as OPERATOR, so this change of user leaves Updated false.
        Assert.False(TestModes.Updated)
    End Sub

    <Fact>
    Public Sub AddressIsAddedLastKeptAcrossLoadAndRemoved()
        Connections.Load()
        ' After Load, the two fixed entries close the list.
        Assert.Equal({"MQTT", "CLOUD M2M"}, Connections.Availables.Skip(Connections.Availables.Count - 2))
        ' UpdateIP adds an address that is not yet listed at the end of the list.
        Connections.UpdateIP("127.0.0.1:5999")
        Assert.Equal("127.0.0.1:5999", Connections.Availables.Last())
        Dim wanted = Connections.Availables.ToList()
        Connections.Availables.Move(Connections.Availables.Count - 1, 0)
        ' UpdatePorts restores the order the list had before the move, with the address last.
        Connections.UpdatePorts()
        Assert.Equal(wanted, Connections.Availables)
        Connections.Load()
        ' The added address is saved and comes back last after Load.
        Assert.Equal("127.0.0.1:5999", Connections.Availables.Last())
        ' UpdateIP on an address already listed removes it, and the removal is saved too.
        Connections.UpdateIP("127.0.0.1:5999")
        Connections.Load()
        Assert.DoesNotContain("127.0.0.1:5999", Connections.Availables)
        ' GetBauds turns the BAUDS entry into its numeric rate.
        Assert.Equal(115200, Connections.GetBauds(Connections.BAUDS.B115200))
    End Sub
End Class
