''' <summary>
''' Stand-in for the simulator's plug-in end that OMSI_Client connects to. It listens on loopback
''' (port from the command line, 10351 by default), prints the nick line the client sends and
''' passes each line typed on standard input to the client, so that a user plays the simulator:
''' /active 1, /pause 1, /year 2024, /doy 32, /time 36000, /schedule_active 1 and so on.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim port As Integer = 10351
        If args.Length > 0 Then port = CInt(args(0))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Wartet auf 127.0.0.1:" & port)
        Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
            Dim streamr As New IO.StreamReader(client.GetStream())
            Dim streamw As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True}
            Console.WriteLine("Nick: " & streamr.ReadLine())
            Dim line As String = Console.ReadLine()
            Do Until line Is Nothing
                streamw.WriteLine(line)
                line = Console.ReadLine()
            Loop
        End Using
    End Sub
End Module
