' Stand-in GenIO board, as a console program:
'   GenIOBoard --port 5000 [--address 1] [--cloud-id ABCDE [--cloud-port 13000]] [--mqtt-port 1883]
'              [--prog-id GENIO001] [--micro 1] [--slaves "Slave A,Slave B"] [--datetime]
Module Program
    Sub Main(args As String())
        Dim options As New Dictionary(Of String, String)
        For i = 0 To args.Length - 1
            If args(i).StartsWith("--") Then options(args(i).Substring(2)) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("--"), args(i + 1), "")
        Next
        Dim board As New Board With {
            .Address = CByte(If(options.GetValueOrDefault("address"), "1")),
            .ProgId = If(options.GetValueOrDefault("prog-id"), "GENIO001"),
            .Micro = CByte(If(options.GetValueOrDefault("micro"), "1")),
            .CloudClientId = options.GetValueOrDefault("cloud-id"),
            .UseDateTime = options.ContainsKey("datetime")
        }
        If options.ContainsKey("slaves") Then board.Slaves.AddRange(options("slaves").Split(","c))
        board.Start(CInt(If(options.GetValueOrDefault("port"), "5000")), CInt(If(options.GetValueOrDefault("cloud-port"), "13000")), CInt(If(options.GetValueOrDefault("mqtt-port"), "0")))
        Console.WriteLine($"GenIOBoard at address {board.Address} on 127.0.0.1:{board.Port}" &
                          If(board.CloudClientId IsNot Nothing, $", cloud relay for '{board.CloudClientId}' on {board.CloudPort}", "") &
                          If(options.ContainsKey("mqtt-port"), $", MQTT broker on {options("mqtt-port")}", ""))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
