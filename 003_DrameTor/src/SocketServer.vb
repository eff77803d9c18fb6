' Runs a TCP listener inside a COM-visible Windows Forms user control, with a fixed pool of client
' slots, and reports activity to the host through events. Init sizes the slot array, stores the
' settings and starts a listen thread, plus an idle-timeout thread unless flag value 2 is set. The
' listen thread loops on BeginAccept and waits on allDone until WebSocketAccept has claimed a free
' slot and started a receive. WebSocketRead stores the byte count and raises OnRead; the host
' copies the data with ClientRead and calls ClientReadMore to receive again. Slot teardown goes
' through DisconnectClient, which resets a slot's fields under a lock.
Imports System.IO
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net
Imports System.Security.Permissions

<ComClass(SocketServer.ClassId, SocketServer.InterfaceId, SocketServer.EventsId)> _
Partial Public Class SocketServer : Inherits UserControl

    ''' <summary>
    ''' These identities are given to the ComClass attribute above; COM hosts find the class, its
    ''' interface and its event interface by them.
    ''' </summary>
    Public Const ClassId As String = "52d9b028-a3f9-42cb-9ccc-ca149e456171"
    Public Const InterfaceId As String = "7d2a5f73-2c9b-422b-953e-d2c493e2df56"
    Public Const EventsId As String = "872e673e-aca7-4e03-8d11-4c516d1cb854"

    ''' <summary>
    ''' ComRegisterFunction makes COM registration of the assembly call this with the control's
    ''' type, which is passed on to ComRegistration.
    ''' </summary>
    <Global.System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Global.System.Runtime.InteropServices.ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As System.Type)
        ComRegistration.RegisterControl(t)
    End Sub

    <Global.System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never), Global.System.Runtime.InteropServices.ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As System.Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    ' Mouse events
    Public Shadows Event Click()
    ''' <summary>
    ''' Click shadows the base event so that this parameterless event is the one exposed; DblClick
    ''' follows the same shape.
    ''' </summary>
    Public Event DblClick()

    ''' <summary>
    ''' Turns the base EventArgs-style Click into the parameterless Click declared above.
    ''' </summary>
    Private Sub SocketServer_Click(sender As System.Object, e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub SocketServer_DoubleClick(sender As System.Object, e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    Public Property ForegroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    Public Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    ''' <summary>
    ''' The getter always yields Nothing and the setter always clears the base image, so no
    ''' background image is ever kept; a non-null value only shows a message box.
    ''' </summary>
    Public Overrides Property BackgroundImage() As Image
        Get
            Return Nothing
        End Get
        Set(value As Image)
            If value IsNot Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    ' Focus border
    Private Sub UserControl_LostFocus(sender As System.Object, e As System.EventArgs) Handles Me.LostFocus
        Call ActiveXControlHelpers.HandleFocus(Me)
    End Sub


#Region "Private parts"
    ''' <summary>
    ''' Each server has its own: the listen loop waits on it after each BeginAccept, and
    ''' WebSocketAccept or StopServer sets it.
    ''' </summary>
    Private allDone As New ManualResetEvent(False)

    ''' <summary>
    ''' Each Thread object is created once per control, and a Thread can be started only once, so a
    ''' second Init on the same instance throws ThreadStateException, which Init catches and returns
    ''' as 1.
    ''' </summary>
    Private threadServer As New Thread(AddressOf ServerListen)
    Private threadSocketKill As New Thread(AddressOf SocketKillTimer)
    Private ServerSocket As Socket
    Private serverep As IPEndPoint
    ''' <summary>
    ''' One WebSocket per slot, indexed by slot number; a slot is free while its iSocknum is
    ''' negative and in use while iSocknum equals its index.
    ''' </summary>
    Private Clients As WebSocket()

    Private sServerIP As String
    Private iServerPort As Integer
    Private iMaxClients As Short
    Private iServerTimeOut As Integer
    ''' <summary>
    ''' Bit value 2 turns off the idle-timeout thread; bit value 1 keeps a client connected after a
    ''' send completes, otherwise ClientSendCB disconnects it.
    ''' </summary>
    Private iServerFlags As Short
    ''' <summary>
    ''' Both background loops poll this; StopServer sets it and then wakes the listen loop through
    ''' allDone.
    ''' </summary>
    Private bShutdown As Boolean
    ''' <summary>
    ''' Only Init writes LENum and LEMsg, so LastErrNum and LastErrMsg describe the last failed
    ''' Init.
    ''' </summary>
    Private LENum As Integer = 0
    Private LEMsg As String = String.Empty

#End Region

#Region "Designer support"
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Call InitializeComponent()

        OnCreateControl()
    End Sub

    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_SETFOCUS As Integer = &H7
        Const WM_PARENTNOTIFY As Integer = &H210
        Const WM_DESTROY As Integer = &H2
        Const WM_LBUTTONDOWN As Integer = &H201
        Const WM_RBUTTONDOWN As Integer = &H204

        Select Case m.Msg

            Case WM_SETFOCUS
                ' Raise the Enter event
                OnEnter(New EventArgs())

            Case WM_PARENTNOTIFY
                ' A mouse button was pressed on a child control: raise the Enter event
                ' if this control does not hold the focus yet.
                If m.WParam.ToInt32() = WM_LBUTTONDOWN OrElse m.WParam.ToInt32() = WM_RBUTTONDOWN Then
                    ' Enter is raised only when focus is arriving from outside, not when a click
                    ' moves it between children.
                    If Not ContainsFocus Then
                        OnEnter(New EventArgs())
                    End If
                End If

            Case WM_DESTROY
                ' The underlying window is being destroyed. Clean this control up.
                If Not IsDisposed AndAlso Not Disposing Then
                    ' Disposing twice is avoided by checking both IsDisposed and Disposing first.
                    Dispose()
                End If
        End Select

        ' Every message, handled above or not, still reaches the base window procedure.
        MyBase.WndProc(m)
    End Sub

    Private Sub SocketServer_ControlAdded(sender As System.Object, e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' Each child added to the control gets ValidationHandler wired in, so focus leaving
        ' through any child can reach the checks below.
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    Friend Sub ValidationHandler(sender As Object, e As EventArgs)
        ' Ignore focus events if focus is just moving between controls within
        ' this UserControl.
        If ContainsFocus Then
            Return
        End If

        ' Fire the Leave event indicating that the focus has actually left
        ' this UserControl.
        OnLeave(e)
        ' When Validating is cancelled and there is an active child, focus goes back to it; when
        ' it is cancelled with no active child, Validated is still raised.
        If (CausesValidation) Then
            Dim ce As New CancelEventArgs()
            OnValidating(ce)
            If (ce.Cancel AndAlso ActiveControl IsNot Nothing) Then
                ActiveControl.Focus()
            Else
                OnValidated(e)
            End If
        End If
    End Sub
#End Region


    '   Socket Server Events
    Public Event OnAccept(ByVal iIndex As Short, ByVal sRemoteIP As String)
    ''' <summary>
    ''' The error location codes used in this class are 1 for listen setup, 2 for a full pool, 3 for
    ''' accept failure and 4 for the timeout thread; iIndex is -1 when no slot applies.
    ''' </summary>
    Public Event OnRead(ByVal iIndex As Short, ByVal iByteCount As Short)
    Public Event OnSendComplete(ByVal iIndex As Short, ByVal iLength As Integer)
    Public Event OnDisconnect(ByVal iIndex As Short)
    Public Event OnError(ByVal iIndex As Short, ByVal iErrloc As Short, ByVal iErrnum As Integer, ByVal sErrtext As String)

    '   Socket Server object properties
    Public ReadOnly Property LastErrNum As Integer
        Get
            Return LENum
        End Get
    End Property

    Public ReadOnly Property LastErrMsg As String
        Get
            Return LEMsg
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 on success and 1 on any exception, with the details in LastErrNum and LastErrMsg.
    ''' For example, iMC = 4 creates slots 0 to 3. The settings are stored before the threads start
    ''' because both threads read them. iTimeout is in seconds.
    ''' </summary>
    Public Function Init(sIP As String, iPort As Integer, iMC As Short, iTimeout As Integer, iFlags As Short) As Short
        Dim i As Short

        Try
            ReDim Clients(0 To iMC - 1)

            sServerIP = sIP
            iServerPort = iPort
            iMaxClients = iMC
            iServerTimeOut = iTimeout
            iServerFlags = iFlags

            For i = 0 To iMC - 1
                Clients(i) = New WebSocket
            Next i

            bShutdown = False

            ' Flag value 2 clear means the idle-timeout thread runs.
            If (iServerFlags And 2) = 0 Then
                threadSocketKill.Start()
            End If
            threadServer.Start()

            Return 0
        Catch ex As Exception
            LENum = ex.HResult
            LEMsg = ex.Message
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Always returns 0. Shutting down a listening socket may throw, which is ignored. The Finally
    ''' block closes the listener and sets allDone, so the listen loop wakes, sees bShutdown and
    ''' leaves, and its Finally then frees every slot.
    ''' </summary>
    Public Function StopServer()

        Try
            bShutdown = True
            ServerSocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        Finally
            ' Before Init, after a failed listen setup or on a second stop there is no listener.
            If ServerSocket IsNot Nothing Then ServerSocket.Close()
            ServerSocket = Nothing
            allDone.Set()
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Returns -2 for an index out of range, -1 for a free slot, 0 when nothing was read and -3
    ''' after an exception, which also drops the client. Otherwise it copies min(bufSize,
    ''' iBytesRead) bytes into the caller's existing array but returns the full count. For example,
    ''' with 100 bytes read and bufSize 64, it copies 64 and returns 100. iBytesRead is not cleared,
    ''' so repeated calls see the same data until the next receive.
    ''' </summary>
    Public Function ClientRead(iIndex As Short, ByRef buffer As Byte(), bufSize As Short) As Short
        If iIndex < 0 Or iIndex >= iMaxClients Then
            Return -2
        End If
        Try
            With Clients(iIndex)
                If .iSocknum >= 0 Then
                    If .iBytesRead = 0 Then Return 0

                    If bufSize > .iBytesRead Then
                        bufSize = .iBytesRead
                    End If
                    Array.Copy(.buffer, buffer, bufSize)

                    Return .iBytesRead
                End If
            End With
        Catch ex As Exception
            DisconnectClient(iIndex, True)
            Return -3
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Codes are 2 for out of range, 1 for a free slot, 3 after an exception and 0 when a receive
    ''' was started. The receive reuses the slot's own buffer, so data not yet copied by ClientRead
    ''' is overwritten. Completion lands in WebSocketRead.
    ''' </summary>
    Public Function ClientReadMore(iIndex As Short)
        If iIndex < 0 Or iIndex >= iMaxClients Then
            Return 2
        End If
        Try
            With Clients(iIndex)
                If .iSocknum >= 0 Then
                    .s.BeginReceive(.buffer, 0, WebSocket.BufferSize, SocketFlags.None, AddressOf WebSocketRead, Clients(iIndex))
                    Return 0
                End If
            End With
        Catch ex As Exception
            DisconnectClient(iIndex, True)
            Return 3
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Same return codes as ClientReadMore. Completion lands in ClientSendCB with the slot as
    ''' state, where the connection may be closed depending on flag value 1.
    ''' </summary>
    Public Function ClientSend(iIndex As Short, buffer As Byte(), bufSize As Integer) As Short
        If iIndex < 0 Or iIndex >= iMaxClients Then
            Return 2
        End If
        Try
            With Clients(iIndex)
                If .iSocknum >= 0 Then
                    .s.BeginSend(buffer, 0, bufSize, SocketFlags.None, AddressOf ClientSendCB, Clients(iIndex))
                    Return 0
                End If
            End With
        Catch ex As Exception
            DisconnectClient(iIndex, True)
            Return 3
        End Try
        Return 1
    End Function

    Public Function ClientDisconnect(iIndex As Short) As Short
        Return DisconnectClient(iIndex, False)
    End Function

    Public Sub SocketKillTimer()

        ' Declared outside the loop so that OnError can report the slot being checked when the
        ' exception occurred.
        Dim iClient As Short = -1

        Do While Not bShutdown
            Try
                Thread.Sleep(1000)

                Dim now = DateTime.UtcNow.Ticks

                For iClient = 0 To iMaxClients - 1
                    ' Rechecked per slot so that a stop does not wait for the whole sweep.
                    If bShutdown Then
                        Exit For
                    End If
                    With Clients(iClient)
                        If .iSocknum >= 0 Then
                            ' Ticks are 100 ns, so one second is 10,000,000 ticks. For example, a
                            ' timeout of 30 allows 300,000,000 ticks since lTickCount. TicksPerSecond
                            ' is a Long, which keeps the product from overflowing Integer.
                            If Math.Abs(now - .lTickCount) > (iServerTimeOut * TimeSpan.TicksPerSecond) Then
                                DisconnectClient(iClient, True)
                            End If
                        End If
                    End With
                Next
            Catch ex As Exception
                RaiseEvent OnError(iClient, 4, ex.HResult, ex.Message)
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' The backlog equals the slot count. The address must parse as a literal, and because the
    ''' socket is InterNetwork only IPv4 endpoints can bind. A failure here raises OnError with
    ''' location 1 and still runs the Finally block.
    ''' </summary>
    Public Sub ServerListen()
        Dim i As Short

        Try
            serverep = New IPEndPoint(IPAddress.Parse(sServerIP), iServerPort)

            ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ServerSocket.Bind(serverep)
            ServerSocket.Listen(iMaxClients)

            Do While Not bShutdown
                ' Reset comes before BeginAccept, so a Set left by the previous accept cannot let
                ' this WaitOne pass before the new accept is handled.
                allDone.Reset()

                ' Start an asynchronous socket to listen for clients.
                ServerSocket.BeginAccept(AddressOf WebSocketAccept, ServerSocket)

                ' Wait until the accept has been handled to continue
                allDone.WaitOne()
            Loop

        Catch ex As Exception
            RaiseEvent OnError(-1, 1, ex.HResult, ex.Message)
        Finally
            ' Slots are freed without OnDisconnect and then set to Nothing, so the pool no longer
            ' exists once the listen thread ends.
            For i = 0 To iMaxClients - 1
                DisconnectClient(i, False)
                Clients(i) = Nothing
            Next
        End Try
    End Sub

    Public Sub WebSocketAccept(ar As IAsyncResult)
        Dim i As Short = -1

        Try
            ' The connection is taken before a slot is claimed, so a failed accept (the listener
            ' closed by StopServer) leaves every slot free.
            Dim listener As Socket = CType(ar.AsyncState, Socket)
            Dim accepted As Socket = listener.EndAccept(ar)
            ' Claiming sets iSocknum and the timestamp first, so the idle timer may see an in-use
            ' slot whose socket is still Nothing for a moment. DisconnectClient allows for this.
            For i = 0 To iMaxClients - 1
                With Clients(i)
                    If .iSocknum < 0 Then
                        .iSocknum = i
                        .lTickCount = DateTime.UtcNow.Ticks
                        Exit For
                    End If
                End With
            Next
            ' When no slot is free, the loop runs to its end and leaves i equal to iMaxClients.
            ' For example, with 2 slots both busy, i ends as 2.
            If i >= iMaxClients Then
                RaiseEvent OnError(-1, 2, 0, "No available clients for WebSocketAccept")
                accepted.Close()
                Return
            End If
            Clients(i).s = accepted
            Clients(i).remoteendpoint = CType(Clients(i).s.RemoteEndPoint, IPEndPoint)

            ' OnAccept fires before the first receive is started, so the host learns of the slot
            ' before any OnRead for it.
            RaiseEvent OnAccept(i, Clients(i).remoteendpoint.Address.ToString)
            Clients(i).s.BeginReceive(Clients(i).buffer, 0, WebSocket.BufferSize, SocketFlags.None, AddressOf WebSocketRead, Clients(i))

        Catch ex As Exception
            RaiseEvent OnError(i, 3, ex.HResult, ex.Message)
            ' A connection that fails right after the accept (the peer reset it) gives its slot back.
            If i >= 0 And i < iMaxClients AndAlso Clients(i) IsNot Nothing Then DisconnectClient(i, False)
        Finally
            ' Setting allDone here on every path, including errors and a full pool, is what lets
            ' the listen loop issue its next accept.
            allDone.Set()
        End Try
    End Sub
    ''' <summary>
    ''' A zero-byte receive means the peer closed, and the client is disconnected with OnDisconnect.
    ''' No new receive is started here; the host re-arms it with ClientReadMore. If the state cannot
    ''' be read, iIndex stays -1 and DisconnectClient just returns 2.
    ''' </summary>
    Public Sub WebSocketRead(ar As IAsyncResult)
        Dim iIndex As Short
        Dim ws As WebSocket

        iIndex = -1
        Try
            ws = CType(ar.AsyncState, WebSocket)
            iIndex = ws.iSocknum
            ws.iBytesRead = ws.s.EndReceive(ar)
            If ws.iBytesRead = 0 Then
                DisconnectClient(iIndex, True)
                Return
            End If

            ' Data keeps the client from being dropped as idle.
            ws.lTickCount = DateTime.UtcNow.Ticks
            ' A slot already freed has iSocknum -1, which this range check keeps from raising
            ' OnRead.
            If iIndex >= 0 And iIndex < iMaxClients Then
                RaiseEvent OnRead(iIndex, ws.iBytesRead)
            End If
        Catch ex As Exception
            DisconnectClient(iIndex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The Return inside Try still runs Finally. With flag value 1 clear, every completed send is
    ''' followed by OnSendComplete and then a disconnect with OnDisconnect. With it set, only a
    ''' failed send disconnects.
    ''' </summary>
    Public Sub ClientSendCB(ar As IAsyncResult)
        Dim iIndex As Short
        Dim iResult As Integer
        Dim bError As Boolean = False

        iIndex = -1
        Try
            Dim ws As WebSocket = CType(ar.AsyncState, WebSocket)
            iIndex = ws.iSocknum

            iResult = ws.s.EndSend(ar)
            ws.lTickCount = DateTime.UtcNow.Ticks
            If iIndex >= 0 And iIndex < iMaxClients Then
                RaiseEvent OnSendComplete(iIndex, iResult)
            End If
            Return
        Catch ex As Exception
            bError = True
        Finally
            If bError Or ((iServerFlags And 1) = 0) Then
                DisconnectClient(iIndex, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns 2 for an index out of range, 0 when a used slot was freed and 1 when the slot was
    ''' already free or Shutdown threw, since the Return 0 is then skipped. OnDisconnect is raised
    ''' before the lock whenever bEvent is true, whether or not the slot is still in use. The fields
    ''' are reset before Shutdown, so the slot reads as free even when Shutdown fails, and Finally
    ''' still closes the socket.
    ''' </summary>
    Private Function DisconnectClient(iIndex As Short, bEvent As Boolean) As Short
        If iIndex < 0 Or iIndex >= iMaxClients Then
            Return 2
        End If

        If bEvent Then
            RaiseEvent OnDisconnect(iIndex)
        End If

        ' The timer and an I/O callback can free the same slot at once; one at a time does it.
        SyncLock Clients(iIndex)
            With Clients(iIndex)
                If .iSocknum >= 0 Then
                    ' shutdown and close the old connection
                    Try
                        .remoteendpoint = Nothing
                        .iSocknum = -1
                        .iBytesRead = 0
                        .lTickCount = 0
                        .s.Shutdown(SocketShutdown.Both)
                        Return 0
                    Catch ex As Exception
                    Finally
                        ' A slot that an accept has just claimed may not hold its socket yet.
                        If .s IsNot Nothing Then .s.Close()
                        .s = Nothing
                    End Try
                End If
                Return 1
            End With
        End SyncLock
    End Function
End Class
