Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' A mosquitto broker of the test's own on a free loopback port, with a config of its own.
''' </summary>
Friend Class Broker
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder per broker keeps the config, password file and certificates of tests that run
    ''' at the same time apart; Dispose deletes it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "phmqtt-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Private proc As Process

    Public Sub New(Optional ByVal config As String = "allow_anonymous true")
        Directory.CreateDirectory(Dir)
        ' Binding port 0 makes the OS pick a free loopback port; the probe is stopped at once so
        ' mosquitto can bind that port itself.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The first config line binds the listener to loopback on the chosen port; each "DIR" in
        ' the caller's text becomes the folder path, so "password_file DIR/passwd" names a file
        ' inside it.
        File.WriteAllText(Path.Combine(Dir, "mosquitto.conf"), "listener " & Port & " 127.0.0.1" & vbLf & config.Replace("DIR", Dir) & vbLf)
    End Sub

    Public Function Start() As Broker
        proc = Process.Start(New ProcessStartInfo("mosquitto", "-c " & Path.Combine(Dir, "mosquitto.conf")) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Polls up to 50 times, 100 ms apart (about 5 s), until a TCP connect succeeds; if none
        ' does, Start still returns and the test fails later at Connect.
        For i As Integer = 1 To 50
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        ' Returning the broker lets a test write New Broker().Start() inside its Using.
        Return Me
    End Function

    ''' <summary>Runs a tool (openssl, mosquitto_passwd) in the broker's folder.</summary>
    Public Sub Run(ByVal tool As String, ByVal args As String)
        ' The tool runs in the broker's folder, so relative names such as passwd or ca.crt are
        ' created where the config's DIR paths point.
        Using p As Process = Process.Start(New ProcessStartInfo(tool, args) With {.WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardError = True})
            ' Draining stderr before WaitForExit stops a tool with a lot of output from blocking
            ' on a full pipe.
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            ' A tool that fails stops the test here rather than later, when the broker starts
            ' without its files.
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose, as in the first test, finds the process already exited and the folder
        ' already deleted, so it does nothing more.
        If Not proc.HasExited Then proc.Kill()
        proc.WaitForExit()
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' The Mqtt control as a host uses it, with every event it raises recorded in order.
''' </summary>
Friend Class Host
    Public ReadOnly Control As New Mqtt()
    Public GetSetErrors As Integer
    Public MethodErrors As Integer
    ''' <summary>
    ''' Events are queued as text in the order they are raised, and NextEvent can wait on the queue
    ''' until the next one arrives.
    ''' </summary>
    Private ReadOnly events As New BlockingCollection(Of String)

    Public Sub New()
        AddHandler Control.ConnectionClosed, Sub() events.Add("closed")
        AddHandler Control.MqttMsgPublished, Sub(id, ispub) events.Add("published " & id & " " & ispub)
        AddHandler Control.MqttMsgPublishReceived, Sub(topic, msg, qos, dup, retain) events.Add("received " & topic & " " & msg & " " & qos & " " & dup & " " & retain)
        ' Granted levels come as a comma-separated string plus their count, e.g. "1,0" and 2 for
        ' two topics.
        AddHandler Control.MqttMsgSubscribed, Sub(id, granted, size) events.Add("subscribed " & id & " " & granted & " " & size)
        AddHandler Control.MqttMsgUnsubscribed, Sub(id) events.Add("unsubscribed " & id)
        ' Error events are only counted, not queued, so they never shift the order that NextEvent
        ' sees.
        AddHandler Control.GetSetError, Sub() GetSetErrors += 1
        AddHandler Control.MethodError, Sub() MethodErrors += 1
    End Sub

    Public Function Connected(ByVal broker As Broker) As Host
        Assert.Equal(0, Control.Init("127.0.0.1", broker.Port, False, "", "", 0))
        Assert.Equal(0, Control.Connect("", "", ""))
        Return Me
    End Function

    ''' <summary>The next event within waitMs, or "none".</summary>
    Public Function NextEvent(Optional ByVal waitMs As Integer = 5000) As String
        Dim e As String = Nothing
        ' TryTake waits up to waitMs; a timeout gives "none", so tests can assert that no event
        ' arrived.
        Return If(events.TryTake(e, waitMs), e, "none")
    End Function
End Class

Public Class MqttTests

    <Fact>
    Public Sub ConnectSubscribePublishReceiveUnsubscribeDisconnect()
        Using broker As Broker = New Broker().Start()
            Dim host As Host = New Host().Connected(broker)
            Dim c As Mqtt = host.Control
            Assert.True(c.IsConnected)
            ' Connect was given an empty client id, so the id must be one the control generated in
            ' GUID form.
            Assert.True(Guid.TryParse(c.ClientID, Nothing))
            Assert.True(c.CleanSession)
            Assert.False(c.WillFlag)

            ' A retained message waits on the broker for the subscriber.
            Dim other As Host = New Host().Connected(broker)
            ' Publish returns the message id, which the published event must repeat; retain True
            ' keeps "kept" on the broker for later subscribers.
            Dim id As Integer = other.Control.Publish("t/a", "kept", 1, True)
            Assert.Equal("published " & id & " True", other.NextEvent())

            id = c.Subscribe({"t/a", "t/b"}, {1S, 0S})
            ' "1,0 2" are the levels granted for t/a and t/b in request order, followed by their
            ' count.
            Assert.Equal("subscribed " & id & " 1,0 2", host.NextEvent())
            ' The retained copy arrives right after the subscription is acknowledged, with retain
            ' True and QoS 1, the lower of the published 1 and the granted 1.
            Assert.Equal("received t/a kept 1 False True", host.NextEvent())
            For qos As Short = 0 To 2
                id = c.Publish("t/b", "text " & qos, qos, False)
                ' The publish confirmation and the delivery of the message to this same client may
                ' come in either order, so both events are taken and checked with Contains.
                Dim events As New List(Of String) From {host.NextEvent(), host.NextEvent()}
                Assert.Contains("published " & id & " True", events)
                ' The subscription granted 0, so the broker sends at 0.
                Assert.Contains("received t/b text " & qos & " 0 False False", events)
            Next
            id = other.Control.Publish("t/a", "two", 2, False)
            ' Sent at QoS 2 to a subscription granted 1, the message is delivered at 1, the lower
            ' of the two.
            Assert.Equal("received t/a two 1 False False", host.NextEvent())

            id = c.Unsubscribe({"t/a", "t/b"})
            Assert.Equal("unsubscribed " & id, host.NextEvent())
            other.Control.Publish("t/a", "gone", 0, False)
            ' A one-second wait with no event shows the unsubscribe took effect.
            Assert.Equal("none", host.NextEvent(1000))

            Assert.Equal(0, c.Disconnect())
            Assert.Equal("closed", host.NextEvent())
            Assert.False(c.IsConnected)
            ' Calls that succeed raise no error event.
            Assert.Equal(0, host.MethodErrors)
            Assert.Equal(0, host.GetSetErrors)

            ' A broker that goes away closes the other connection.
            broker.Dispose()
            Dim e As String
            ' Other events still queued for the second client are skipped; the loop ends at
            ' "closed", or at "none" after 5 s without events.
            Do
                e = other.NextEvent()
            Loop Until e = "closed" OrElse e = "none"
            Assert.Equal("closed", e)
            Assert.False(other.Control.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub Credentials_AndTheBrokersRefusal()
        ' Anonymous clients are refused, and the password file has to exist before Start, because
        ' mosquitto reads it from the config when it starts.
        Using broker As New Broker("allow_anonymous false" & vbLf & "password_file DIR/passwd")
            ' -c creates the file and -b takes the password from the command line, giving user
            ' "user" with "secret".
            broker.Run("mosquitto_passwd", "-b -c passwd user secret")
            broker.Start()
            Dim c As New Mqtt()
            Assert.Equal(0, c.Init("127.0.0.1", broker.Port, False, "", "", 0))
            ' A wrong password and missing credentials both return 5, and the same control can
            ' still connect afterwards with the right ones.
            Assert.Equal(5, c.Connect("id1", "user", "wrong"))
            Assert.False(c.IsConnected)
            Assert.Equal(5, c.Connect("id1", "", ""))
            Assert.Equal(0, c.Connect("id1", "user", "secret"))
            ' A client id passed to Connect is kept as ClientID, with no GUID generated.
            Assert.Equal("id1", c.ClientID)
            Assert.True(c.IsConnected)
            c.UnLoad()
        End Using
    End Sub

    <Fact>
    Public Sub ProtocolVersion_AndReadOnlySettings()
        Using broker As Broker = New Broker().Start()
            Dim c As New Mqtt()
            Assert.Equal(0, c.Init("127.0.0.1", broker.Port, False, "", "", 0))
            ' Init leaves protocol version 4; setting 3 is accepted and used for the connect that
            ' follows.
            Assert.Equal(4, c.ProtocolVersion)
            c.ProtocolVersion = 3
            Assert.Equal(3, c.ProtocolVersion)
            Assert.Equal(0, c.Connect("", "", ""))
            Assert.Equal(0, c.Disconnect())
            ' An unsupported value gives 4, not the 3 set before.
            c.ProtocolVersion = 9
            Assert.Equal(4, c.ProtocolVersion)

            Assert.Equal(3, c.AttempsOnRetry)
            Assert.Equal(10000, c.DelayOnRetry)
            Assert.Equal(100, c.InFlightQueueSize)
            ' These read back fixed defaults: Port reports 1883 even though Init was given the
            ' broker's port.
            Assert.Equal(1883, c.Port)
            Assert.Equal(8883, c.SslPort)
            Assert.Equal(30000, c.TimeoutOnConnection)
            Assert.Equal(30000, c.TimeoutOnReceiving)
            Assert.False(c.WillFlag)
            ' After Init the will fields are Nothing, while before Init and after UnLoad WillTopic
            ' reads as an empty string.
            Assert.Null(c.WillTopic)
            Assert.Null(c.WillMessage)
            Assert.Equal(0, c.WillQosLevel)
            Assert.Equal("1.0.0", c.Version)
        End Using
    End Sub

    <Fact>
    Public Sub BeforeInitAndAfterUnLoad_ErrorValues()
        Using broker As Broker = New Broker().Start()
            Dim host As New Host()
            Dim c As Mqtt = host.Control
            ' Round 1 runs before Init and round 2 after UnLoad; both must give the same error
            ' values.
            For round As Integer = 1 To 2
                host.MethodErrors = 0
                Assert.Equal(-1, c.Connect("", "", ""))
                Assert.Equal(-1, c.Publish("t", "x", 0, False))
                Assert.Equal(-1, c.Subscribe({"t"}, {0S}))
                Assert.Equal(-1, c.Unsubscribe({"t"}))
                Assert.Equal(-1, c.Disconnect())
                ' Each of the five failing calls raises one MethodError.
                Assert.Equal(5, host.MethodErrors)
                host.GetSetErrors = 0
                Assert.False(c.IsConnected)
                Assert.False(c.CleanSession)
                Assert.Equal("", c.ClientID)
                Assert.Equal(-1, c.ProtocolVersion)
                Assert.Equal(-1, c.AttempsOnRetry)
                Assert.Equal(-1, c.TimeoutOnReceiving)
                Assert.Equal("", c.WillTopic)
                Assert.Equal(-1, c.WillQosLevel)
                ' Each of the eight property reads above raises one GetSetError.
                Assert.Equal(8, host.GetSetErrors)
                If round = 1 Then
                    host.Connected(broker)
                    ' A level outside 0-255 cannot be sent.
                    Assert.Equal(-1, c.Subscribe({"t"}, {300S}))
                    Assert.Equal(0, c.UnLoad())
                    ' UnLoad on a connected control closes the connection and raises
                    ' ConnectionClosed.
                    Assert.Equal("closed", host.NextEvent())
                End If
            Next
            ' A second UnLoad has nothing loaded and returns 1.
            Assert.Equal(1, c.UnLoad())
        End Using
    End Sub

    <Fact>
    Public Sub SecureInit_ConnectsToTlsListener()
        Using broker As New Broker("allow_anonymous true" & vbLf & "cafile DIR/ca.crt" & vbLf & "certfile DIR/server.crt" & vbLf & "keyfile DIR/server.key")
            ' A self-signed CA, then a server key and request whose certificate the CA signs
            ' below.
            broker.Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 2 -subj /CN=TestCA")
            broker.Run("openssl", "req -newkey rsa:2048 -nodes -keyout server.key -out server.csr -subj /CN=127.0.0.1")
            File.WriteAllText(Path.Combine(broker.Dir, "san.ext"), "subjectAltName=IP:127.0.0.1" & vbLf)
            broker.Run("openssl", "x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -out server.crt -days 2 -extfile san.ext")
            ' The client certificate is self-signed rather than issued by the CA.
            broker.Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout client.key -out client.crt -days 2 -subj /CN=client")
            ' Makes the server key readable by the mosquitto process.
            broker.Run("chmod", "644 server.key")
            broker.Start()
            Dim c As New Mqtt()
            ' True selects TLS on the same port the listener uses, with the CA file to check the
            ' server and the client certificate file.
            Assert.Equal(0, c.Init("127.0.0.1", broker.Port, True, Path.Combine(broker.Dir, "ca.crt"), Path.Combine(broker.Dir, "client.crt"), 4))
            Assert.Equal(0, c.Connect("", "", ""))
            Assert.True(c.IsConnected)
            c.UnLoad()
        End Using
    End Sub

End Class
