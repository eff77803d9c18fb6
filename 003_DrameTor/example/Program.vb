Imports DrameTor

''' <summary>
''' An echo server on 127.0.0.1 and the port given on the command line: every client's bytes are
''' sent back to it. Enter stops the server.
''' </summary>
Module Program

    Private WithEvents server As SocketServer

    Sub Main(ByVal args As String())
        server = New SocketServer()
        ' Flags 1: keep a client connected after a send; clients are dropped after 300 s.
        Console.WriteLine("Init: " & server.Init("127.0.0.1", CInt(args(0)), 5, 300, 1))
        Console.WriteLine("Echoing on 127.0.0.1:" & args(0) & "; Enter stops the server.")
        Console.ReadLine()
        Console.WriteLine("StopServer: " & server.StopServer())
    End Sub

    Private Sub server_OnAccept(ByVal iIndex As Short, ByVal sRemoteIP As String) Handles server.OnAccept
        Console.WriteLine("Client " & iIndex & " connected from " & sRemoteIP)
    End Sub

    Private Sub server_OnRead(ByVal iIndex As Short, ByVal iByteCount As Short) Handles server.OnRead
        Dim buffer(WebSocket.BufferSize - 1) As Byte
        Dim count As Short = server.ClientRead(iIndex, buffer, WebSocket.BufferSize)
        Console.WriteLine("Client " & iIndex & " sent " & count & " bytes")
        server.ClientSend(iIndex, buffer, count)
        server.ClientReadMore(iIndex)
    End Sub

    Private Sub server_OnDisconnect(ByVal iIndex As Short) Handles server.OnDisconnect
        Console.WriteLine("Client " & iIndex & " disconnected")
    End Sub

End Module
