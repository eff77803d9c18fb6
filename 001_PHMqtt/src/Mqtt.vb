Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Permissions
Imports System.Security.Cryptography.X509Certificates
Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages
Imports System.Text

<ComClass(Mqtt.ClassId, Mqtt.InterfaceId, Mqtt.EventsId)> _
Public Class Mqtt

    ''' <summary>
    ''' These GUIDs identify the class, interface and event interface to COM. Changing any of them
    ''' breaks hosts built against the registered values.
    ''' </summary>
    Public Const ClassId As String = "31C14E17-9F0A-4E32-98A4-73003ABF38EF"
    Public Const InterfaceId As String = "5E2AA8AF-47E5-469A-B878-5BE0E16F3DE2"
    Public Const EventsId As String = "97659E83-0BB1-43C8-B69C-1F12177F4F9C"

    Public Event Click()
    Public Event DblClick()

    Dim client As MqttClient

    Public Event ConnectionClosed()
    Public Event MqttMsgPublished(ByVal msgid As Integer, ByVal ispub As Boolean)
    Public Event MqttMsgPublishReceived(ByVal topic As String, ByVal msg As String, ByVal qoslvl As Short, ByVal dupflag As Boolean, ByVal retain As Boolean)
    Public Event MqttMsgSubscribed(ByVal msgid As Integer, ByVal grantedqoslvls As String, ByVal gqlsize As Integer)
    Public Event MqttMsgUnsubscribed(ByVal msgid As Integer)

    ''' <summary>
    ''' GetSetError comes from property getters and setters; MethodError comes from the public
    ''' methods.
    ''' </summary>
    Public Event GetSetError()
    Public Event MethodError()

#Region "ComRegistration"
    ''' <summary>
    ''' Runs during COM registration and unregistration to add or remove the extra entries a control
    ''' needs.
    ''' </summary>
    <ComRegisterFunction()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    <ComUnregisterFunction()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region

    Private Sub Mqtt_Click(sender As Object, e As EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub Mqtt_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

#Region "Property Wrappers"
    ''' <summary>
    ''' Shadows redeclares the member on this class so ComClass exposes it through the COM
    ''' interface.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        'This property allows you to change the visibility of the control from your Client application
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property


    Public Shadows Property Enabled() As Boolean
        'This property allows you to determine if the control is enabled or disabled in your Client application
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property


    Public Shadows Property ForegroundColor() As Integer
        'This property allows you to change the foreground color (ForeColor property) from your Client Application
        Get
            ' OLE colors keep red in the low byte, so 255 (&HFF) reads as pure red.
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property


    Public Shadows Property BackgroundColor() As Integer
        'This property allows you to change the background color (BackColor property) from your Client application
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property


    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            'In ActiveX controls you can assign a picture property to both the background image, and the 
            'foreground image using two different methods GetPicture and Picture. GetPicture is the property
            'used to get the background image, and Picture is used to get the forground image. For simplicity
            'with this wrapper you have direct access to both properties through the background image. However
            'there are some use cases where you may want to use a different property prompt for the background
            'image and putting GetPicture here accomplishes this, and simplifies having to type the property name out.
            'This is really a matter of your style preference when writing ActiveX code.
            Return Nothing
        End Get
        Set(ByVal value As System.Drawing.Image)
            'Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead
            If Not value Is Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            ' The base image is always cleared, whatever value is passed.
            MyBase.BackgroundImage = Nothing
        End Set
    End Property


#End Region

#Region "Method Wrappers"
    Public Overrides Sub Refresh()
        'Note that the general technique used to wrap the Refresh method is to 
        'just call the Base Class implementation of the method
        MyBase.Refresh()
    End Sub


#End Region

    ''' <summary>
    ''' Force Validating Events to fire when the control's parent form loses focus
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Called explicitly so control-creation handling runs during construction.
        Call OnCreateControl()
    End Sub

    ''' <summary>
    ''' This method is overridden to provide default handling for the ActiveX control embedded in Internet Explorer. 
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_SETFOCUS As Integer = &H7       ' Used to handle focus
        Const WM_PARENTNOTIFY As Integer = &H210 ' Used to handle focus
        Const WM_LBUTTONDOWN As Integer = &H201  ' Used to handle focus
        Const WM_RBUTTONDOWN As Integer = &H204  ' Used to handle focus
        Const WM_DESTROY As Integer = &H2        ' Used to handle Close()


        Select Case m.Msg
            Case WM_SETFOCUS
                ' Handles it's own WM_SETFOCUS
                Call OnEnter(New System.EventArgs())
            Case WM_PARENTNOTIFY
                Select Case m.WParam.ToInt32
                    ' For WM_PARENTNOTIFY, the low word of WParam holds the child's mouse message.
                    ' Enter is raised only when focus is not already inside the control.
                    Case WM_LBUTTONDOWN, WM_RBUTTONDOWN
                        ' Execute your own mouse down
                        If Not Me.ContainsFocus Then
                            Call OnEnter(New System.EventArgs())
                        End If
                End Select
            Case WM_DESTROY
                ' The host destroying the window disposes the control. The guard prevents a second
                ' Dispose while one is already running.
                If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                    Me.Dispose()
                End If
        End Select

        ' Every message, handled or not, still reaches the base window procedure.
        MyBase.WndProc(m)
    End Sub

    Private Sub Mqtt_ControlAdded(sender As Object, e As ControlEventArgs) Handles Me.ControlAdded
        ' This event will fire when child controls are added to the user control.
        ' Wire all controls with handlers to handle validation events (Cause Validation, Enter and Leave events )
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' This handler is shared by all child controls, it's used to simulate the behavior of entering and leaving the 
    ''' usercontrol, performing appropriate validation on the usercontrol and the child controls.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Leave and validation run only when focus has left the whole control, not when it moves
        ' between its children.
        If Me.ContainsFocus Then
            Exit Sub
        End If
        Call OnLeave(e)
        If Me.CausesValidation Then
            Dim args As New System.ComponentModel.CancelEventArgs()
            Call OnValidating(args)
            ' A cancelled validation puts focus back on the active child, and Validated is
            ' skipped.
            If args.Cancel = True AndAlso Me.ActiveControl IsNot Nothing Then
                Me.ActiveControl.Focus()
            Else
                Call OnValidated(e)
            End If
        End If
    End Sub

    Public ReadOnly Property Version() As String
        Get
            Try
                Return "1.0.0"
            Catch ex As Exception
                GetSetErrorHandler()
                Return ""
            End Try

        End Get
    End Property

    ''' <summary>
    '''   True if the client's underlying channel is connected
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Try
                Return client.IsConnected
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    '''   True if the connection has clean session
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property CleanSession() As Boolean
        Get
            Try
                Return client.CleanSession
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Client identifier
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ClientID() As String
        Get
            Try
                Return client.ClientId
            Catch ex As Exception
                GetSetErrorHandler()
                Return ""
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Get/Set MQTT protocol version 3.1 (3) or 3.1.1 (4)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ProtocolVersion() As Integer
        Get
            Try
                Select Case client.ProtocolVersion
                    Case uPLibrary.Networking.M2Mqtt.MqttProtocolVersion.Version_3_1
                        Return 3
                    Case uPLibrary.Networking.M2Mqtt.MqttProtocolVersion.Version_3_1_1
                        Return 4
                    Case Else
                        ' 0 means the client reports a version not mapped here; -1 below means
                        ' there is no client.
                        Return 0
                End Select
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
        Set(value As Integer)
            Try
                Select Case value
                    Case 3
                        client.ProtocolVersion = uPLibrary.Networking.M2Mqtt.MqttProtocolVersion.Version_3_1
                    Case 4
                        client.ProtocolVersion = uPLibrary.Networking.M2Mqtt.MqttProtocolVersion.Version_3_1_1
                    Case Else
                        client.ProtocolVersion = uPLibrary.Networking.M2Mqtt.MqttProtocolVersion.Version_3_1_1
                End Select

            Catch ex As Exception
                GetSetErrorHandler()
            End Try

        End Set
    End Property

    ''' <summary>
    '''   Attempts on delivery for a message flagged with QoS level 1
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property AttempsOnRetry() As Integer
        Get
            Try
                ' The settings properties below are read-only views of client.Settings and return
                ' -1 when there is no client.
                Return client.Settings.AttemptsOnRetry
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Delay between reconnects or delivery retries (in ms)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property DelayOnRetry() As Integer
        Get
            Try
                Return client.Settings.DelayOnRetry
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Max size for managed incoming and outgoing message queues
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property InFlightQueueSize() As Integer
        Get
            Try
                Return client.Settings.InflightQueueSize
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Get MQTT Port
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Port() As Integer
        Get
            Try
                Return client.Settings.Port
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Get MQTT SSL Port
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SslPort() As Integer
        Get
            Try
                Return client.Settings.SslPort
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Max timeout for connection operation
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property TimeoutOnConnection() As Integer
        Get
            Try
                Return client.Settings.TimeoutOnConnection
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get

    End Property

    ''' <summary>
    '''   Get Timeout receiving in ms
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property TimeoutOnReceiving() As Integer
        Get
            Try
                Return client.Settings.TimeoutOnReceiving
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
    End Property

    ''' <summary>
    '''   True if a last will message is set
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property WillFlag() As Boolean
        Get
            Try
                Return client.WillFlag
            Catch ex As Exception
                GetSetErrorHandler()
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Return the last will that has to be published
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property WillMessage() As String
        Get
            Try
                Return client.WillMessage
            Catch ex As Exception
                GetSetErrorHandler()
                Return ""
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Get the QoS level to use to publish the last will message
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property WillQosLevel() As Integer
        Get
            Try
                Return client.WillQosLevel
            Catch ex As Exception
                GetSetErrorHandler()
                Return -1
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Get the topic on which the last will message has to be published
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property WillTopic() As String
        Get
            Try
                Return client.WillTopic
            Catch ex As Exception
                GetSetErrorHandler()
                Return ""
            End Try

        End Get
    End Property

    ''' <summary>
    '''   Raises ConnectionClosed when connection is closing or closed
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub client_ConnectionClosed(ByVal sender As Object, ByVal e As EventArgs)

        ' Exceptions from the host's handler are swallowed so they do not propagate back into the
        ' client.
        Try

            RaiseEvent ConnectionClosed()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    '''   Raises MqttMsgPublished when a message was successfully published
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub client_MqttMsgPublished(ByVal sender As Object, ByVal e As MqttMsgPublishedEventArgs)

        Try

            RaiseEvent MqttMsgPublished(e.MessageId, e.IsPublished)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    '''   Raises MqttMsgPublishReceived when a message is received on subscribed topic
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub client_MqttMsgPublishReceived(ByVal sender As Object, ByVal e As MqttMsgPublishEventArgs)

        Try

            ' The payload is decoded as UTF-8; bytes that are not valid UTF-8 become replacement
            ' characters.
            RaiseEvent MqttMsgPublishReceived(e.Topic, System.Text.Encoding.UTF8.GetString(e.Message), e.QosLevel, e.DupFlag, e.Retain)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    '''   Raises MqttMsgSubscribed when subscription has been confirmed by the broker
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub client_MqttMsgSubscribed(ByVal sender As Object, ByVal e As MqttMsgSubscribedEventArgs)

        Dim mystr As String = ""
        Dim i As Integer
        Dim upper As Integer
        ' An empty GrantedQoSLevels gives upper = -1, so the loop is skipped and the Substring
        ' below gets a length of -1 and throws. The Catch swallows that, so no MqttMsgSubscribed
        ' event is raised for that confirmation.
        upper = e.GrantedQoSLevels.GetUpperBound(0)


        Try

            ' Each granted level is appended followed by a comma.
            For i = 0 To upper
                mystr = mystr & e.GrantedQoSLevels(i).ToString & ","
            Next i
            ' Drops the trailing comma. For granted levels {1, 0} the string goes from "1,0," to
            ' "1,0", and gqlsize is upper + 1 = 2.
            mystr = mystr.Substring(0, Len(mystr) - 1)

            ' gqlsize is the number of levels in the joined string.
            RaiseEvent MqttMsgSubscribed(e.MessageId, mystr, upper + 1)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    '''   Raises MqttMsgUnsubscribed when unsubscription has been confirmed by the broker
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub client_MqttMsgUnsubscribed(ByVal sender As Object, ByVal e As MqttMsgUnsubscribedEventArgs)

        Try

            RaiseEvent MqttMsgUnsubscribed(e.MessageId)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub GetSetErrorHandler()
        Try
            RaiseEvent GetSetError()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MethodErrorHandler()
        Try
            RaiseEvent MethodError()
        Catch ex As Exception

        End Try
    End Sub

    Public Function Init(ByVal server As String, ByVal port As Int32, ByVal secure As Boolean, ByVal cacert As String, ByVal clientcert As String, ByVal sslprotocl As Integer) As Integer


        Dim ca_cert As X509Certificate
        Dim client_cert As X509Certificate
        Dim mysslprotocol As MqttSslProtocols

        ' Values 0 to 4 map in order from None through TLSv1_2. Any other value also means None.
        Select Case sslprotocl
            Case 0
                mysslprotocol = MqttSslProtocols.None
            Case 1
                mysslprotocol = MqttSslProtocols.SSLv3
            Case 2
                mysslprotocol = MqttSslProtocols.TLSv1_0
            Case 3
                mysslprotocol = MqttSslProtocols.TLSv1_1
            Case 4
                mysslprotocol = MqttSslProtocols.TLSv1_2
            Case Else
                mysslprotocol = MqttSslProtocols.None
        End Select

        'Wrap your own code here and return a valid error code if something fails
        Try
            ' And does not short-circuit, so Equals runs on both paths even when secure is False;
            ' a Nothing path throws and Init returns -1. Certificates load only when secure is set
            ' and both paths are non-empty; otherwise both stay Nothing.
            If secure And Not cacert.Equals("") And Not clientcert.Equals("") Then
                ' load CA certificate
                ca_cert = New X509Certificate(cacert)

                ' load client certificate with private key
                client_cert = New X509Certificate(clientcert)
            End If

            ' A client from an earlier Init is disconnected first, so it raises no more events.
            If client IsNot Nothing Then client.Disconnect()

            ' create client instance 
            client = New MqttClient(server, port, secure, ca_cert, client_cert, mysslprotocol)
            AddHandler client.ConnectionClosed, AddressOf client_ConnectionClosed
            AddHandler client.MqttMsgPublished, AddressOf client_MqttMsgPublished
            AddHandler client.MqttMsgPublishReceived, AddressOf client_MqttMsgPublishReceived
            AddHandler client.MqttMsgSubscribed, AddressOf client_MqttMsgSubscribed
            AddHandler client.MqttMsgUnsubscribed, AddressOf client_MqttMsgUnsubscribed

            ' 0 means the client was created; no connection is made until Connect.
            Return 0

        Catch ex As Exception
            MethodErrorHandler()
            Return -1
        End Try

    End Function

    Public Function Connect(ByVal clientid As String, ByVal userid As String, ByVal password As String) As Integer

        ' An empty clientid is replaced with a new GUID string, so every such connect uses a
        ' different identity. If CleanSession is off, that prevents resuming an earlier session.
        If clientid.Equals("") Then
            clientid = Guid.NewGuid().ToString()
        End If

        Try

            ' Credentials are sent only when both userid and password are non-empty; if either is
            ' empty, the connect is anonymous.
            If userid.Equals("") Or password.Equals("") Then
                ' Returns the client's connect result widened to Integer, or -1 on any exception.
                Return client.Connect(clientid)
            Else
                Return client.Connect(clientid, userid, password)
            End If

        Catch ex As Exception

            MethodErrorHandler()
            Return -1
        End Try
    End Function

    Public Function Disconnect() As Integer

        Try

            ' Any exception returns -1 below.
            client.Disconnect()

        Catch ex As Exception
            MethodErrorHandler()
            Return -1
        End Try

        ' Reached only when Disconnect did not throw, because the Catch returns -1 first.
        Return 0
    End Function


    Public Function Publish(ByVal topic As String, ByVal msg As String, ByVal qoslvl As Short, ByVal retain As Boolean) As Integer

        Try

            'Wrap your own code here and return a valid error code if something fails
            Return client.Publish(topic, System.Text.Encoding.UTF8.GetBytes(msg), Convert.ToByte(qoslvl), retain)

        Catch ex As Exception
            MethodErrorHandler()
            Return -1
        End Try

    End Function

    Public Function Subscribe(ByVal topics() As String, ByVal qoslvls() As Short) As Integer

        Dim i As Integer
        Dim upper As Integer
        upper = qoslvls.GetUpperBound(0)
        Dim qos() As Byte

        Try
            ' qos is sized from qoslvls, not topics, so the caller must pass one level per topic
            ' in the same order.
            ReDim qos(upper)

            For i = 0 To upper
                ' A level outside 0 to 255 makes Convert.ToByte throw, and the whole call returns
                ' -1.
                qos(i) = Convert.ToByte(qoslvls(i))
            Next i

            'Wrap your own code here and return a valid error code if something fails
            Return client.Subscribe(topics, qos)

        Catch ex As Exception
            MethodErrorHandler()
            Return -1
        End Try

    End Function

    Public Function Unsubscribe(ByVal topics() As String) As Integer

        Try

            'Wrap your own code here and return a valid error code if something fails
            Return client.Unsubscribe(topics)

        Catch ex As Exception
            MethodErrorHandler()
            Return -1
        End Try

    End Function

    Public Function UnLoad()
        'Wrap your own code here and return a valid error code if something fails
        Try
            ' Unlike the other methods, this returns 1 on failure, not -1.
            client.Disconnect()
        Catch ex As Exception
            MethodErrorHandler()
            Return 1
        Finally
            ' Runs even when Disconnect throws, so after UnLoad every member returns its error
            ' value until Init is called again.
            client = Nothing
        End Try

        Return 0
    End Function

End Class
