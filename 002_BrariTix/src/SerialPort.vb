Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Windows.Forms

<ComClass(SerialPort.ClassId, SerialPort.InterfaceId, SerialPort.EventsId)> _
Partial Public Class SerialPort

    ''' <summary>
    ''' These GUIDs identify the class, its interface and its event interface to COM clients.
    ''' Changing any of them breaks existing registrations and compiled clients.
    ''' </summary>
    Public Const ClassId As String = "e14d7453-e5d1-48ec-8fea-e2240e40545c"
    Public Const InterfaceId As String = "944d72ee-43fa-4e36-b902-d25e53660fd9"
    Public Const EventsId As String = "4586f339-1feb-4659-83d1-a41bf897111c"

    Public Event Click()
    Public Event DblClick()

    ''' <summary>
    ''' Declared events take no arguments. A handler reads the state it needs, such as InBufferCount
    ''' or CtsHolding, from the control.
    ''' </summary>
    Dim COMPort As IO.Ports.SerialPort
    Public Event DataReceived()
    Public Event ErrorReceived()
    Public Event PinChanged()
    Public Event Disposed()
    Public Event GetSetError()
    Public Event MethodError()

#Region "Control Settings"

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)
        ' COM registration calls this when the assembly is registered, so the type is recorded as
        ' a control.
        ComRegistration.RegisterControl(t)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ' COM unregistration calls this when the assembly is unregistered.
        ComRegistration.UnregisterControl(t)
    End Sub


#End Region

#Region "Control Property Handlers"

    Private Sub SerialPort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub SerialPort_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

    'new property Visible
    Public Overloads Property Visible() As Boolean
        Get
            ' Visible and Enabled are declared in this class so that they appear on the generated
            ' COM interface.
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    'new property Enabled
    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    'new property ForegroundColor
    Public Overloads Property ForegroundColor() As Integer
        Get
            ' COM hosts pass colours as OLE colour integers, so the value is converted to and from
            ' a Color on each access.
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    'new property BackgroundColor
    Public Overloads Property [BackgroundColor]() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    'new property BackgroundImage
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            ' The getter always returns Nothing.
            Return Nothing
        End Get
        Set(ByVal Value As System.Drawing.Image)
            ' A non-null image shows a message box, and the base image is then cleared in every
            ' case.
            If Value IsNot Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", _
                        MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    'new function Refresh()
    Public Overloads Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

#End Region

    '
    'HERE WE CAN ADD OUR ACTIVEX PROPERTIES AND FUNCTIONS
    '


#Region " FUNCTIONS LIBRARY "

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    Public Sub New()
        InitializeComponent()
        ' COMPort stays Nothing after construction. Until Init is called, every property and
        ' method below fails inside its Try and returns its error value.
        OnCreateControl()
    End Sub

    ''' <summary>
    ''' Handle the WndProc of the control to catch messages required for events
    ''' </summary>
    ''' <param name="m">Message to process</param>
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' WM_DESTROY is handled here so the control is disposed when the host destroys its window;
        ' the IsDisposed and Disposing checks stop Dispose from running twice.
        Const WM_DESTROY As Integer = &H2
        Const WM_SETFOCUS As Integer = &H7
        Const WM_PARENTNOTIFY As Integer = &H210
        Const WM_LBUTTONDOWN As Integer = &H201
        Const WM_RBUTTONDOWN As Integer = &H204

        ' List of events to handle in this sub
        Select Case m.Msg
            ' The host gives no Enter notification, so getting window focus raises OnEnter here.
            Case WM_SETFOCUS
                OnEnter(New EventArgs)
            ' A left or right button press on a child control raises OnEnter only when focus is
            ' not already inside this control.
            Case WM_PARENTNOTIFY
                ' A mouse click on a contained control
                If m.WParam.ToInt32 = WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = WM_RBUTTONDOWN Then
                    ' if the contained controls are showing focus do nothing
                    If Not Me.ContainsFocus Then
                        OnEnter(New EventArgs)
                    End If
                End If
            Case WM_DESTROY
                ' make sure the host cleans up the control
                If Not IsDisposed AndAlso Not Disposing Then Me.Dispose()
        End Select

        ' The base WndProc runs after every case above, so default processing still happens for
        ' the messages handled here.
        MyBase.WndProc(m)

    End Sub

    Private Sub SerialPort_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' Call procedure to wire up handlers each time a control is added to the control
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' This runs when a contained control loses focus. Leave and validation are raised only once
    ''' focus has left this whole control, not when it moves between its own children.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' if the focus has already moved off control ignore focus
        If Not Me.ContainsFocus Then
            OnLeave(e)

            If Me.CausesValidation Then
                ' Create the cancel args to be used duirng the validation
                Dim ValidateArgs As New CancelEventArgs
                OnValidating(ValidateArgs)
                ' When validation is cancelled, focus returns to the active child and Validated is
                ' not raised.
                If ValidateArgs.Cancel AndAlso Me.ActiveControl IsNot Nothing Then
                    ' is validation canceld move focus back
                    Me.ActiveControl.Focus()
                Else        'validation successful, fire validated event
                    OnValidated(e)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Property to set or get the name of the serial comm port.
    ''' </summary>
    Public Property PortName() As String
        Get
            ' The getters of PortName, BaudRate, Parity, StopBits, Encoding, ParityReplace, the
            ' buffer sizes, the counts and the timeouts report failure only through a return value
            ' ("ERROR" or -1) and do not raise GetSetError. The signal and flag getters raise
            ' GetSetError and return False.
            Try
                Return COMPort.PortName
            Catch ex As Exception
                Return "ERROR"
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                COMPort.PortName = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Property to set or get the baud rate of the serial comm port.
    ''' </summary>
    Public Property BaudRate() As Integer
        Get
            Try
                Return COMPort.BaudRate
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                COMPort.BaudRate = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Property to set or get the parity value.
    ''' </summary>
    Public Property Parity() As String
        Get
            Try
                ' "?" is returned for a Parity value outside the five named members.
                Select Case COMPort.Parity
                    Case IO.Ports.Parity.Even
                        Return "E"
                    Case IO.Ports.Parity.Mark
                        Return "M"
                    Case IO.Ports.Parity.None
                        Return "N"
                    Case IO.Ports.Parity.Odd
                        Return "O"
                    Case IO.Ports.Parity.Space
                        Return "S"
                    Case Else
                        Return "?"
                End Select
            Catch ex As Exception
                Return "ERROR"
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' This comparison is case-sensitive and has no Case Else. Any value other than
                ' "E", "M", "N", "O" or "S" leaves the parity unchanged and raises no event.
                Select Case Value
                    Case "E"
                        COMPort.Parity = IO.Ports.Parity.Even
                    Case "M"
                        COMPort.Parity = IO.Ports.Parity.Mark
                    Case "N"
                        COMPort.Parity = IO.Ports.Parity.None
                    Case "O"
                        COMPort.Parity = IO.Ports.Parity.Odd
                    Case "S"
                        COMPort.Parity = IO.Ports.Parity.Space
                End Select
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Property to set or get the number of data bits.
    ''' </summary>
    Public Property DataBits() As Integer
        Get
            Try
                Return COMPort.DataBits
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                COMPort.DataBits = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Property to set or get the number of stop bits
    ''' </summary>
    Public Property StopBits() As Decimal
        Get
            Try
                ' There is no Case Else here. A value outside the four members falls through the
                ' Select and returns the Decimal default, 0.
                Select Case COMPort.StopBits
                    Case IO.Ports.StopBits.None
                        Return 0
                    Case IO.Ports.StopBits.One
                        Return 1
                    Case IO.Ports.StopBits.OnePointFive
                        Return 1.5D
                    Case IO.Ports.StopBits.Two
                        Return 2
                End Select
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Decimal)
            Try
                ' Only 0, 1, 1.5 and 2 are acted on; any other value leaves StopBits unchanged
                ' without raising GetSetError. If the port rejects a value, GetSetError is raised.
                Select Case Value
                    Case 0
                        COMPort.StopBits = IO.Ports.StopBits.None
                    Case 1
                        COMPort.StopBits = IO.Ports.StopBits.One
                    Case 1.5D
                        COMPort.StopBits = IO.Ports.StopBits.OnePointFive
                    Case 2
                        COMPort.StopBits = IO.Ports.StopBits.Two
                End Select
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Property to set or get the encoding byte values
    ''' </summary>
    Public Property Encoding() As String
        Get
            Try
                ' The checks run in this order. An encoding that matches none of them is returned
                ' as its ToString text instead of a name.
                If COMPort.Encoding.Equals(System.Text.Encoding.ASCII) Then
                    Return "ASCII"
                ElseIf COMPort.Encoding.Equals(System.Text.Encoding.UTF8) Then
                    Return "UTF8"
                ElseIf COMPort.Encoding.Equals(System.Text.Encoding.UTF32) Then
                    Return "UTF32"
                ElseIf COMPort.Encoding.Equals(System.Text.Encoding.Unicode) Then
                    Return "UNICODE"
                ElseIf COMPort.Encoding.Equals(System.Text.Encoding.GetEncoding(28591)) Then
                    Return "BINARY"
                Else
                    Return COMPort.Encoding.ToString
                End If
            Catch ex As Exception
                Return "ERROR"
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' The name is matched case-insensitively, so "utf8" selects UTF8. An unknown name
                ' sets ASCII without raising GetSetError. A Nothing value throws on ToUpper and
                ' raises GetSetError.
                Select Case Value.ToUpper
                    Case "ASCII"
                        COMPort.Encoding = System.Text.Encoding.ASCII
                    Case "UTF8"
                        COMPort.Encoding = System.Text.Encoding.UTF8
                    Case "UTF32"
                        COMPort.Encoding = System.Text.Encoding.UTF32
                    Case "UNICODE"
                        COMPort.Encoding = System.Text.Encoding.Unicode
                    Case "BINARY"
                        COMPort.Encoding = System.Text.Encoding.GetEncoding(28591)
                    Case Else
                        COMPort.Encoding = System.Text.Encoding.ASCII
                End Select
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' True to enable DTR signal during serial communication.
    ''' </summary>
    Public Property DtrEnable() As Boolean
        Get
            Try
                Return COMPort.DtrEnable
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                COMPort.DtrEnable = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' True to enable RTS signal during serial communication.
    ''' </summary>
    Public Property RtsEnable() As Boolean
        Get
            Try
                Return COMPort.RtsEnable
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                COMPort.RtsEnable = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Read-only property True if CTS signal is being held high
    ''' </summary>
    Public ReadOnly Property CtsHolding() As Boolean
        Get
            Try
                Return COMPort.CtsHolding
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Read-only property True if DSR signal is being held high
    ''' </summary>
    Public ReadOnly Property DsrHolding() As Boolean
        Get
            Try
                Return COMPort.DsrHolding
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Read-only property True if CD signal is being held high
    ''' </summary>
    Public ReadOnly Property CDHolding() As Boolean
        Get
            Try
                Return COMPort.CDHolding
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Read-only property True if port is in Open state
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Try
                Return COMPort.IsOpen
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' True if null bytes are ignored when transmitted between the port and receive buffer.
    ''' </summary>
    Public Property DiscardNull() As Boolean
        Get
            Try
                Return COMPort.DiscardNull
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                COMPort.DiscardNull = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Set or get the byte that replaces invalid bytes in a data stream
    ''' </summary>
    Public Property ParityReplace() As String
        Get
            Try
                ' The byte is returned as decimal digits, for example 63 becomes "63".
                Return CStr(COMPort.ParityReplace)
            Catch ex As Exception
                Return "ERROR"
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' The string must be a number from 0 to 255, for example "63". Text such as "?" or
                ' a value such as "300" fails the conversion and raises GetSetError.
                COMPort.ParityReplace = CByte(Value)
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Set or Get the number of bytes in the internal input buffer.  
    ''' DataReceived event is fired if the number of bytes in the buffer equals this amount.
    ''' </summary>
    Public Property RThreshold() As Integer
        Get
            Try
                Return COMPort.ReceivedBytesThreshold
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                ' This is the byte count in the input buffer at which DataReceived fires. If the
                ' port rejects the value, GetSetError is raised and the old threshold stays.
                COMPort.ReceivedBytesThreshold = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Get or set the size of the SerialPort input buffer
    ''' </summary>
    Public Property InBufferSize() As Integer
        Get
            Try
                Return COMPort.ReadBufferSize
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                COMPort.ReadBufferSize = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Get or set the size of the output buffer of the serial port
    ''' </summary>
    Public Property OutBufferSize() As Integer
        Get
            Try
                Return COMPort.WriteBufferSize
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                COMPort.WriteBufferSize = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Get the number of bytes currently in the input buffer
    ''' </summary>
    Public ReadOnly Property InBufferCount() As Integer
        Get
            Try
                Return COMPort.BytesToRead
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Get the number of bytes currently in the output buffer
    ''' </summary>
    Public ReadOnly Property OutBufferCount() As Integer
        Get
            Try
                Return COMPort.BytesToWrite
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Get or set the number of milliseconds before a time out occurs when a read operation does not finish.
    ''' </summary>
    Public Property ReadTimeout() As Integer
        Get
            Try
                Return COMPort.ReadTimeout
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                COMPort.ReadTimeout = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Get or set the number of milliseconds before a time out occurs when a Write operation does not finish
    ''' </summary>
    Public Property WriteTimeout() As Integer
        Get
            Try
                Return COMPort.WriteTimeout
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                COMPort.WriteTimeout = Value
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Get or set the handshaking protocol
    ''' </summary>
    Public Property HandShake() As String
        Get
            Try
                Select Case COMPort.Handshake
                    Case IO.Ports.Handshake.None
                        Return "NONE"
                    Case IO.Ports.Handshake.RequestToSend
                        Return "RTS"
                    Case IO.Ports.Handshake.RequestToSendXOnXOff
                        Return "RTSXONXOFF"
                    Case IO.Ports.Handshake.XOnXOff
                        Return "XONXOFF"
                    ' "UNK" is returned for a Handshake value outside the four named members.
                    Case Else
                        Return "UNK"
                End Select
            Catch ex As Exception
                Return "ERROR"
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                ' The name is matched case-insensitively. An unknown name sets Handshake to None
                ' without raising GetSetError.
                Select Case Value.ToUpper
                    Case "NONE"
                        COMPort.Handshake = IO.Ports.Handshake.None
                    Case "RTS"
                        COMPort.Handshake = IO.Ports.Handshake.RequestToSend
                    Case "RTSXONXOFF"
                        COMPort.Handshake = IO.Ports.Handshake.RequestToSendXOnXOff
                    Case "XONXOFF"
                        COMPort.Handshake = IO.Ports.Handshake.XOnXOff
                    Case Else
                        COMPort.Handshake = IO.Ports.Handshake.None
                End Select
            Catch ex As Exception
                GetSetErrorHandler()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Event handler to catch the DataReceived event of the serial port class.
    ''' </summary>
    Private Sub DataReceivedHandler(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        ' The SerialPort class raises this on a secondary thread, so the host's handler runs on
        ' that thread. Any exception from the handler is swallowed so it never reaches the port's
        ' event thread.
        Try
            RaiseEvent DataReceived()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Event Handler to catch the Error Received event of the serial port class.
    ''' </summary>
    Private Sub ErrorReceivedHandler(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs)
        Try
            RaiseEvent ErrorReceived()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Event handler to catch the Pin Changed event of the serial port class.
    ''' </summary>
    Private Sub PinChangedHandler(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs)
        Try
            RaiseEvent PinChanged()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Event handler to catch the Disposed event of the serial port class.
    ''' </summary>
    Private Sub DisposedHandler(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' This reports disposal of the inner port, which UnLoad triggers, not disposal of this
            ' control.
            RaiseEvent Disposed()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Private subroutine to be called when a get-set error occurs
    ''' </summary>
    Private Sub GetSetErrorHandler()
        Try
            ' Exceptions thrown by the host's GetSetError handler are swallowed, so the setter
            ' that called this still returns normally.
            RaiseEvent GetSetError()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Private subroutine to be called when a method error occurs
    ''' </summary>
    Private Sub MethodErrorHandler()
        Try
            RaiseEvent MethodError()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Public function to get the ports on the machine
    ''' </summary>
    ''' <returns>"ERROR" on error, else returns list</returns>
    Public Function GetPorts() As String
        Dim pNames As String
        Dim sPortName As String
        Try
            pNames = ""
            ' Each name is followed by CRLF, so two ports give "COM1" & vbCrLf & "COM3" & vbCrLf.
            ' With no ports, the result is the empty string.
            For Each sPortName In System.IO.Ports.SerialPort.GetPortNames()
                pNames = pNames & sPortName & vbCrLf
            Next sPortName
            Return pNames
        Catch ex As Exception
            Return "ERROR"
        End Try
    End Function
    ''' <summary>
    ''' Public function to initialize the serial port.
    ''' </summary>
    ''' <returns>0-Success, 1-Error</returns>
    Public Function Init()
        Try
            ' Each call creates a new port with default settings and attaches the four handlers to
            ' it. Settings made on an earlier port are not carried over, so set them again after
            ' Init. An earlier port is closed and released first.
            If COMPort IsNot Nothing Then COMPort.Dispose()
            COMPort = New IO.Ports.SerialPort
            AddHandler COMPort.DataReceived, AddressOf DataReceivedHandler
            AddHandler COMPort.ErrorReceived, AddressOf ErrorReceivedHandler
            AddHandler COMPort.PinChanged, AddressOf PinChangedHandler
            AddHandler COMPort.Disposed, AddressOf DisposedHandler
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to unload the serial port.
    ''' </summary>
    ''' <returns>0-Success, 1-Error</returns>
    Public Function UnLoad()
        Try
            ' If COMPort is Nothing, this throws, which is caught, and 1 is returned.
            COMPort.Dispose()
        Catch ex As Exception
            Return 1
        Finally
            ' This runs even when Dispose fails, so after UnLoad the control is back in its
            ' pre-Init state until Init is called again.
            COMPort = Nothing
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to open the serial port
    ''' </summary>
    ''' <returns>0-Success, 1-Error</returns>
    Public Function OpenPort() As Integer
        Try
            ' Port settings are set through the properties before this call. Open failures, such
            ' as a missing or busy port, only show up as the return value 1; no event is raised.
            COMPort.Open()
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to close the serial port
    ''' </summary>
    ''' <returns>0-Success, 1-Error</returns>
    Public Function ClosePort() As Integer
        Try
            COMPort.Close()
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to read the contents of the serial port input buffer.
    ''' </summary>
    ''' <returns>Empty string on error, else returns input buffer contents</returns>
    Public Function ReadExisting() As String
        Try
            ' On failure, ReadExisting and ReadLine raise MethodError and return "". The other
            ' read and write methods return only an error code and raise no event.
            Return COMPort.ReadExisting
        Catch ex As Exception
            MethodErrorHandler()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Public function to read a string from the port up to the newline character.
    ''' </summary>
    ''' <returns>Empty string on error, else returns line read</returns>
    Public Function ReadLine() As String
        Try
            ' This blocks until the port's newline sequence arrives or ReadTimeout expires. A
            ' timeout is reported as "" plus MethodError.
            Return COMPort.ReadLine
        Catch ex As Exception
            MethodErrorHandler()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Public function to read a character from the input buffer.
    ''' </summary>
    ''' <returns>-1 on error, else returns the character</returns>
    Public Function ReadChar() As Integer
        Try
            ' ReadChar and ReadByte use -1 for any failure, including a read timeout.
            Return COMPort.ReadChar
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Public function to read a byte from the input buffer.
    ''' </summary>
    ''' <returns>-1 on error, else returns the byte</returns>
    Public Function ReadByte() As Integer
        Try
            Return COMPort.ReadByte
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Public function to read a byte array from the input buffer.
    ''' </summary>
    ''' <param name="buffer">Array of eight bit unsigned integers.  This is an output parameter</param>
    ''' <param name="offset">Integer that represents the zero based buffer offset to read from</param>
    ''' <param name="count">Integer that represents the number of bytes to read</param>
    ''' <returns>-1 on error, else returns number of bytes read. Also, output buffer of bytes read</returns>
    Public Function ReadByteArray(ByRef buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Try
            ' Read can return fewer bytes than count. The buffer must already hold at least offset
            ' + count elements; otherwise the call fails and -1 is returned.
            Return COMPort.Read(buffer, offset, count)
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Public function to read a character array from the input buffer.
    ''' </summary>
    ''' <param name="buffer">Character array.  This is an output parameter</param>
    ''' <param name="offset">Integer that represents the zero based buffer index offset to read from</param>
    ''' <param name="count">Integer that represents the number of characters to read</param>
    ''' <returns>-1 on error, else returns number of characters read. Also, output buffer of characters</returns>
    Public Function ReadCharArray(ByRef buffer() As Char, ByVal offset As Integer, ByVal count As Integer) As Integer
        Try
            ' As with ReadByteArray, the returned count can be smaller than count, and the array
            ' must already be large enough.
            Return COMPort.Read(buffer, offset, count)
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Public function to write data to the serial port output buffer.
    ''' </summary>
    ''' <param name="buffer">String representing the data to write to the output buffer</param>
    ''' <returns>0- Success, 1-Error</returns>
    Public Function Write(ByVal buffer As String) As Integer
        Try
            ' Write, WriteLine and the array writes return 1 on any failure, including a closed
            ' port or a write timeout, without raising MethodError.
            COMPort.Write(buffer)
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function equivalent to calling the Write method with a text string followed by the new line value of the port
    ''' </summary>
    ''' <param name="buffer">String to be written to output buffer</param>
    ''' <returns>0-Success, 1-Error</returns>
    Public Function WriteLine(ByVal buffer As String) As Integer
        Try
            COMPort.WriteLine(buffer)
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to write a subset of an array of bytes to the output buffer.
    ''' </summary>
    ''' <param name="buffer">Array of eight bit unsigned integers</param>
    ''' <param name="offset">Integer that represents the zero based buffer index offset to write from</param>
    ''' <param name="count">Integer that represents the number of bytes to write</param>
    ''' <returns>0-Success, or 1-Failure</returns>
    Public Function WriteByteArray(ByRef buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Try
            ' The array must hold at least offset + count elements; otherwise the call fails and 1
            ' is returned.
            COMPort.Write(buffer, offset, count)
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to write a subset of an character array to the output buffer.
    ''' </summary>
    ''' <param name="buffer">Character array</param>
    ''' <param name="offset">Integer that represents the zero based buffer index offset to write from</param>
    ''' <param name="count">Integer that represents the number of characters to write</param>
    ''' <returns>0-Success, 1-Failure</returns>
    Public Function WriteCharArray(ByRef buffer() As Char, ByVal offset As Integer, ByVal count As Integer)
        Try
            COMPort.Write(buffer, offset, count)
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to discard the contents of the input buffer.
    ''' </summary>
    ''' <returns>0-Success, 1-Failure</returns>
    Public Function DiscardInBuffer() As Integer
        Try
            COMPort.DiscardInBuffer()
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Public function to discard the contents of the output buffer.
    ''' </summary>
    ''' <returns>0-Success, 1-Failure</returns>
    Public Function DiscardOutBuffer() As Integer
        Try
            COMPort.DiscardOutBuffer()
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function

#End Region

End Class
