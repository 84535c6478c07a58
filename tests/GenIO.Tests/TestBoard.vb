Imports System.Net
Imports System.Net.Sockets
Imports GenIOBoard

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the stand-in board on free loopback ports and points the library at a scratch folder.</summary>
Public Class TestBoard
    Implements IDisposable

    Public ReadOnly Board As New Board With {.Slaves = New List(Of String) From {"Boiler", "Pump"}}
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("genio").FullName

    Public Sub New(Optional configure As Action(Of Board) = Nothing, Optional mqttPort As Integer = 0)
        ' The board's broker and the links wait on the thread pool while tests block on them.
        ThreadPool.SetMinThreads(32, 32)
        Globals.SetEnvironment(Folder, "EN", 300, 1, New MqttSetup)
        Connections.ProtocolAddress = 1
        configure?.Invoke(Board)
        Board.Start(0, FreePort(), mqttPort)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Public Function Device() As GenIODevice
        Dim dev As New GenIODevice
        dev.SetIpAndPort("127.0.0.1", Board.Port, Nothing)
        Return dev
    End Function

    ''' <summary>Starts the process and waits for its OnProcessFinished; the lambda runs while it works.</summary>
    Public Shared Sub RunToEnd(process As GenIOProcess, Optional whileRunning As Action = Nothing)
        Dim finished As New ManualResetEventSlim()
        AddHandler process.OnProcessFinished, Sub(s) finished.Set()
        process.Start()
        whileRunning?.Invoke()
        Assert.True(finished.Wait(10000), "the process did not finish")
    End Sub

    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(10)
        While Not condition()
            Assert.True(Date.Now < until, "timed out waiting")
            Thread.Sleep(20)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Board.Stop()
        Directory.Delete(Folder, True)
    End Sub
End Class
