' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Starts it from the command line:
'   dotnet run --project stubs/AlverixServer [-- --port N --data path --certificate path]
Module Program

    Function Main(args As String()) As Integer
        Dim port = StandInServer.DefaultPort
        Dim dataPath = Path.Combine(AppContext.BaseDirectory, "seed.json")
        Dim certificatePath = Path.Combine(AppContext.BaseDirectory, "AlverixServer.pfx")
        Dim index = 0
        While index < args.Length
            Dim name = args(index)
            Dim value = If(index + 1 < args.Length, args(index + 1), Nothing)
            If name = "--port" AndAlso Integer.TryParse(value, port) AndAlso port >= 0 AndAlso port <= 65535 Then
                index += 2
            ElseIf name = "--data" AndAlso Not String.IsNullOrWhiteSpace(value) Then
                dataPath = value
                index += 2
            ElseIf name = "--certificate" AndAlso Not String.IsNullOrWhiteSpace(value) Then
                certificatePath = value
                index += 2
            Else
                Console.Error.WriteLine("Usage: AlverixServer [--port N (default 45751, 0 = any free port)] [--data seed.json] [--certificate AlverixServer.pfx]")
                Return 2
            End If
        End While

        Using server = StandInServer.Start(port, dataPath, certificatePath)
            Console.WriteLine($"Alverix stand-in server listening on 127.0.0.1:{server.Port}")
            Console.WriteLine($"Certificate SHA-256 fingerprint: {server.CertificateFingerprint} (kept in {Path.GetFullPath(certificatePath)})")
            Console.WriteLine("Press Ctrl+C to stop.")
            Using stopped As New ManualResetEventSlim()
                AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                       e.Cancel = True
                                                       stopped.Set()
                                                   End Sub
                stopped.Wait()
            End Using
        End Using
        Return 0
    End Function

End Module
