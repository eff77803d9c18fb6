''' <summary>
''' Groups one socket with its remote endpoint, a 1024-byte buffer, a read count and a tick value.
''' </summary>
Public Class WebSocket
    Public Const BufferSize As Short = 1024
    Public iSocknum As Short = -1
    Public s As System.Net.Sockets.Socket = Nothing
    Public remoteendpoint As System.Net.IPEndPoint = Nothing
    ''' <summary>
    ''' VB array bounds give the upper index, so subtracting one yields exactly BufferSize bytes,
    ''' indices 0 to 1023.
    ''' </summary>
    Public buffer As Byte() = New Byte(BufferSize - 1) {}
    Public iBytesRead As Short = 0
    Public lTickCount As Long = 0

End Class
