Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' A SocketServer as a host uses it, with every event it raises recorded in order.
''' </summary>
Friend Class Host
    Implements IDisposable

    Public ReadOnly Server As New SocketServer()
    Public ReadOnly Port As Integer
    Private ReadOnly events As New BlockingCollection(Of String)

    Public Sub New(ByVal maxClients As Short, ByVal timeout As Integer, ByVal flags As Short, Optional ByVal ip As String = "127.0.0.1")
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Every event is queued as text; the error event keeps only the index and the error
        ' location.
        AddHandler Server.OnAccept, Sub(i, remoteIP) events.Add("accept " & i & " " & remoteIP)
        AddHandler Server.OnRead, Sub(i, count) events.Add("read " & i & " " & count)
        AddHandler Server.OnSendComplete, Sub(i, length) events.Add("sent " & i & " " & length)
        AddHandler Server.OnDisconnect, Sub(i) events.Add("disconnect " & i)
        AddHandler Server.OnError, Sub(i, errloc, errnum, errtext) events.Add("error " & i & " " & errloc)
        ' Init returns a Short, hence 0S.
        Assert.Equal(0S, Server.Init(ip, Port, maxClients, timeout, flags))
        ' The listener binds on its own thread.
        Thread.Sleep(500)
    End Sub

    ''' <summary>Waits up to waitMs for the event, passing over others.</summary>
    Public Function WaitFor(ByVal expected As String, Optional ByVal waitMs As Integer = 5000) As Boolean
        Dim e As String = Nothing
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(waitMs)
        ' The remaining time is recomputed on each take, so all waits together stay within waitMs;
        ' Math.Max keeps the timeout from going negative, which TryTake rejects.
        Do While events.TryTake(e, Math.Max(0, CInt((deadline - Date.UtcNow).TotalMilliseconds)))
            ' Events that do not match are dropped, so a later WaitFor cannot find them.
            If e = expected Then Return True
        Loop
        Return False
    End Function

    Public Function Connect() As TcpClient
        Dim client As New TcpClient()
        client.Connect("127.0.0.1", Port)
        ' A Receive with no data fails after 5 s instead of hanging the test.
        client.ReceiveTimeout = 5000
        Return client
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' StopServer also returns 0 when the server is already stopped, so Dispose may follow a
        ' test's own stop.
        Server.StopServer()
    End Sub
End Class

Public Class SocketServerTests

    Private Shared Function Receive(ByVal client As TcpClient) As String
        Dim buffer(99) As Byte
        ' A single Read of up to 100 bytes; it gives 0 bytes, and so "", once the server has
        ' closed the connection.
        Dim n As Integer = client.GetStream().Read(buffer, 0, 100)
        Return Text.Encoding.ASCII.GetString(buffer, 0, n)
    End Function

    <Fact>
    Public Sub AcceptReadSend_ThenDisconnectAfterSend()
        Using host As New Host(2, 60, 0)
            Dim buffer(WebSocket.BufferSize - 1) As Byte
            Using client As TcpClient = host.Connect()
                Assert.True(host.WaitFor("accept 0 127.0.0.1"))
                ' A connected slot with no data yet returns 0.
                Assert.Equal(0S, host.Server.ClientRead(0, buffer, 100))
                client.GetStream().Write(Text.Encoding.ASCII.GetBytes("ping"), 0, 4)
                Assert.True(host.WaitFor("read 0 4"))
                Assert.Equal(4S, host.Server.ClientRead(0, buffer, 100))
                Assert.Equal("ping", Text.Encoding.ASCII.GetString(buffer, 0, 4))

                ' Flag bit 1 clear: the client is dropped once the send completes.
                Assert.Equal(0S, host.Server.ClientSend(0, Text.Encoding.ASCII.GetBytes("pong"), 4))
                Assert.True(host.WaitFor("sent 0 4"))
                Assert.True(host.WaitFor("disconnect 0"))
                Assert.Equal("pong", Receive(client))
                ' The empty read shows the server closed the connection after the reply.
                Assert.Equal("", Receive(client))
            End Using
            ' Slot 0 is free again, slot 5 does not exist.
            Assert.Equal(-1S, host.Server.ClientRead(0, buffer, 100))
            Assert.Equal(-2S, host.Server.ClientRead(5, buffer, 100))
            Assert.Equal(1, host.Server.ClientReadMore(0))
            ' ClientReadMore answers 1 for a free slot and 2 for an invalid index, like ClientSend
            ' and ClientDisconnect below.
            Assert.Equal(2, host.Server.ClientReadMore(-1))
            Assert.Equal(1S, host.Server.ClientSend(1, buffer, 1))
            ' With maxClients 2 only slots 0 and 1 exist, so index 2 returns 2.
            Assert.Equal(2S, host.Server.ClientSend(2, buffer, 1))
            Assert.Equal(1S, host.Server.ClientDisconnect(0))
            Assert.Equal(2S, host.Server.ClientDisconnect(9))
        End Using
    End Sub

    <Fact>
    Public Sub KeepAfterSend_ReadMore_AndClientDisconnect()
        Using host As New Host(2, 60, 1)
            Dim buffer(WebSocket.BufferSize - 1) As Byte
            Using client As TcpClient = host.Connect()
                Assert.True(host.WaitFor("accept 0 127.0.0.1"))
                client.GetStream().Write(Text.Encoding.ASCII.GetBytes("one"), 0, 3)
                Assert.True(host.WaitFor("read 0 3"))
                Assert.Equal(0S, host.Server.ClientSend(0, Text.Encoding.ASCII.GetBytes("ok"), 2))
                Assert.True(host.WaitFor("sent 0 2"))
                Assert.Equal("ok", Receive(client))

                ' Still connected: the next bytes arrive after ClientReadMore.
                Assert.Equal(0, host.Server.ClientReadMore(0))
                client.GetStream().Write(Text.Encoding.ASCII.GetBytes("three"), 0, 5)
                Assert.True(host.WaitFor("read 0 5"))
                Assert.Equal(5S, host.Server.ClientRead(0, buffer, 100))
                Assert.Equal("three", Text.Encoding.ASCII.GetString(buffer, 0, 5))

                Assert.Equal(0S, host.Server.ClientDisconnect(0))
                ' The client sees the end of the stream and slot 0 becomes free.
                Assert.Equal("", Receive(client))
                Assert.Equal(-1S, host.Server.ClientRead(0, buffer, 100))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SilentClientIsDroppedAfterTimeout_UnlessFlagBit2()
        Using host As New Host(1, 1, 1)
            Using client As TcpClient = host.Connect()
                Assert.True(host.WaitFor("accept 0 127.0.0.1"))
                ' With a 1 s timeout the silent client must be dropped within the 4 s wait.
                Assert.True(host.WaitFor("disconnect 0", 4000))
                Assert.Equal("", Receive(client))
            End Using
        End Using
        ' Flags 3 sets bits 1 and 2: the client stays after a send and is never dropped as idle.
        Using host As New Host(1, 1, 3)
            Using client As TcpClient = host.Connect()
                Assert.True(host.WaitFor("accept 0 127.0.0.1"))
                Assert.False(host.WaitFor("disconnect 0", 3000))
                Assert.Equal(0S, host.Server.ClientSend(0, Text.Encoding.ASCII.GetBytes("still"), 5))
                Assert.Equal("still", Receive(client))
            End Using
        End Using
        ' A client that keeps sending is not idle: each read starts its timeout again.
        Using host As New Host(1, 2, 1)
            Using client As TcpClient = host.Connect()
                Assert.True(host.WaitFor("accept 0 127.0.0.1"))
                ' Ten writes about 0.4 s apart take about 4 s, twice the 2 s timeout, so a timeout
                ' counted from the accept would have dropped the client.
                For i As Integer = 1 To 10
                    client.GetStream().Write(Text.Encoding.ASCII.GetBytes("x"), 0, 1)
                    Assert.True(host.WaitFor("read 0 1"))
                    Assert.Equal(0, host.Server.ClientReadMore(0))
                    Thread.Sleep(400)
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NoFreeSlot_RaisesError()
        Using host As New Host(1, 60, 1)
            ' A client that resets its connection at once does not keep the slot.
            Dim reset As TcpClient = host.Connect()
            ' Linger on with a zero timeout makes Close reset the connection at once.
            reset.LingerState = New LingerOption(True, 0)
            reset.Close()
            ' Gives the server time to see the reset and free the slot.
            Thread.Sleep(300)
            Using first As TcpClient = host.Connect(), second As TcpClient = host.Connect()
                Assert.True(host.WaitFor("accept 0 127.0.0.1"))
                ' Index -1 because no slot was free, with error location 2; slot 0 stays with the
                ' first client.
                Assert.True(host.WaitFor("error -1 2"))
                ' The connection there is no slot for is closed, not left waiting.
                Assert.Equal("", Receive(second))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StopServer_WithAndWithoutClient_ClosesThePort()
        ' No Using here, because the test stops the server itself.
        Dim host As New Host(3, 60, 1)
        Using client As TcpClient = host.Connect()
            Assert.True(host.WaitFor("accept 0 127.0.0.1"))
            Assert.Equal(0, host.Server.StopServer())
            Assert.Equal("", Receive(client))
        End Using
        Thread.Sleep(300)
        ' Connecting to the closed listener throws SocketException.
        Assert.Throws(Of SocketException)(Function() host.Connect())

        Dim idle As New Host(3, 60, 0)
        Assert.Equal(0, idle.Server.StopServer())
        ' A second stop finds no listener and still returns 0.
        Assert.Equal(0, idle.Server.StopServer())
        Thread.Sleep(300)
        Assert.Throws(Of SocketException)(Function() idle.Connect())
    End Sub

    <Fact>
    Public Sub SecondInitFails_AndBadAddressRaisesError()
        Using host As New Host(1, 60, 2)
            ' A second Init on a running server returns 1 and sets LastErrNum and LastErrMsg.
            Assert.Equal(1S, host.Server.Init("127.0.0.1", host.Port, 1, 60, 2))
            Assert.NotEqual(0, host.Server.LastErrNum)
            Assert.NotEqual("", host.Server.LastErrMsg)
        End Using
        ' The listener thread reports the bad address and ends; flag bit 2 keeps the timer off.
        Dim bad As New Host(1, 60, 2, "not-an-address")
        Assert.True(bad.WaitFor("error -1 1"))
    End Sub

    <Fact>
    Public Sub ComRegistration_AndOleColors()
        Dim key As String = "CLSID\{" & SocketServer.ClassId & "}"
        ' Finds and calls the non-public shared method marked ComRegisterFunction, the way COM
        ' registration of the assembly would.
        For Each m As MethodInfo In GetType(SocketServer).GetMethods(BindingFlags.NonPublic Or BindingFlags.Static)
            If m.IsDefined(GetType(ComRegisterFunctionAttribute), False) Then m.Invoke(Nothing, {GetType(SocketServer)})
        Next
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(key & "\Control"))
        ' 1 + 16 + 128 + 256 + 131072 = 131473, the MiscStatus constant written as a decimal
        ' string.
        Assert.Equal("131473", Registry.ClassesRoot.OpenSubKey(key & "\MiscStatus").GetValue(""))
        ' Unregistering twice shows that a second call, finding the subkeys gone, does not throw.
        For i As Integer = 1 To 2
            For Each m As MethodInfo In GetType(SocketServer).GetMethods(BindingFlags.NonPublic Or BindingFlags.Static)
                If m.IsDefined(GetType(ComUnregisterFunctionAttribute), False) Then m.Invoke(Nothing, {GetType(SocketServer)})
            Next
        Next
        Assert.Null(Registry.ClassesRoot.OpenSubKey(key & "\Control"))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(key & "\MiscStatus"))

        Using server As New SocketServer()
            ' An OLE colour keeps red in its low byte, so 255 is pure red and &HFF0000 is pure
            ' blue.
            server.ForegroundColor = 255
            ' ToArgb compares the colour values only, not how the Color was created.
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), server.ForeColor.ToArgb())
            Assert.Equal(255, server.ForegroundColor)
            server.BackgroundColor = &HFF0000
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), server.BackColor.ToArgb())
            Assert.Equal(&HFF0000, server.BackgroundColor)
        End Using
    End Sub

End Class
