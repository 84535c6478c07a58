Imports System.IO.Ports

''' <summary>
''' The links the program offers: serial ports, MQTT, the cloud relay and the saved "host:port"
''' addresses of Connections.txt.
''' </summary>
Public Module Connections
    Public Enum BAUDS
        B9600
        B19200
        B38400
        B57600
        B115200
    End Enum

    Public Property ProtocolAddress As Byte = 1
    Public ReadOnly Property Availables As New ObservableCollection(Of String)
    Private ReadOnly Addresses As New List(Of String)

    Private ReadOnly Property FileName As String
        Get
            Return AppFolder & "Connections.txt"
        End Get
    End Property

    Public Sub Load()
        Addresses.Clear()
        If File.Exists(FileName) Then Addresses.AddRange(File.ReadAllLines(FileName).Where(Function(l) l.Trim() <> ""))
        UpdatePorts()
    End Sub

    ''' <summary>Brings Availables up to date in place, so a selected entry that stays stays selected.</summary>
    Public Sub UpdatePorts()
        Dim wanted = SerialPort.GetPortNames().Concat({"MQTT", "CLOUD M2M"}).Concat(Addresses).ToList()
        For Each gone In Availables.Except(wanted).ToList()
            Availables.Remove(gone)
        Next
        For i = 0 To wanted.Count - 1
            If Availables.Count <= i OrElse Availables(i) <> wanted(i) Then Availables.Insert(i, wanted(i))
        Next
        While Availables.Count > wanted.Count
            Availables.RemoveAt(wanted.Count)
        End While
    End Sub

    ''' <summary>Adds the address last, or removes it when it is already listed, and saves the list.</summary>
    Public Sub UpdateIP(address As String)
        If Addresses.Remove(address) Then
            Availables.Remove(address)
        Else
            Addresses.Add(address)
            Availables.Add(address)
        End If
        File.WriteAllLines(FileName, Addresses)
    End Sub

    ''' <summary>Serial entries are listed by their port name.</summary>
    Public Function GetCOMFromAvailable(entry As String) As String
        Return entry
    End Function

    Public Function GetBauds(rate As BAUDS) As Integer
        Return CInt(rate.ToString().Substring(1))
    End Function
End Module
