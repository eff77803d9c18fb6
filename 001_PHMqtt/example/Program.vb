Imports PHMqtt

''' <summary>
''' Connects to the broker given on the command line, subscribes to a topic, publishes a text to
''' it and prints the events that come back. Enter disconnects.
''' Usage: PHMqtt.Example.exe HOST PORT TOPIC TEXT
''' </summary>
Module Program

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this field, so the control must be
    ''' assigned to it before any event can reach them.
    ''' </summary>
    Private WithEvents mqtt As Mqtt

    Sub Main(ByVal args As String())
        mqtt = New Mqtt()
        ' args(1) goes through CInt, which throws on text that is not a number; False with empty
        ' paths and 0 selects a plain connection, while the TLS test passes True with certificate
        ' paths.
        Console.WriteLine("Init: " & mqtt.Init(args(0), CInt(args(1)), False, "", "", 0))
        ' With an empty client id the tests expect the control to generate a GUID-shaped one,
        ' which the next line prints.
        Console.WriteLine("Connect: " & mqtt.Connect("", "", ""))
        Console.WriteLine("ClientID: " & mqtt.ClientID)
        ' Topics and QoS levels are paired by position in the two arrays, so here the one topic
        ' asks for level 1.
        Console.WriteLine("Subscribe: " & mqtt.Subscribe({args(2)}, {1S}))
        ' The pause gives the broker time to answer the subscription before the publish, so the
        ' message sent next is delivered back to this client.
        Threading.Thread.Sleep(500)
        Console.WriteLine("Publish: " & mqtt.Publish(args(2), args(3), 1, False))
        Console.WriteLine("Enter disconnects.")
        ' Event handlers keep printing while Main blocks here waiting for Enter.
        Console.ReadLine()
        Console.WriteLine("Disconnect: " & mqtt.Disconnect())
        ' The tests expect UnLoad to return 0 the first time and 1 when nothing is loaded.
        Console.WriteLine("UnLoad: " & mqtt.UnLoad())
    End Sub

    Private Sub mqtt_MqttMsgSubscribed(ByVal msgid As Integer, ByVal grantedqoslvls As String, ByVal gqlsize As Integer) Handles mqtt.MqttMsgSubscribed
        Console.WriteLine("MqttMsgSubscribed: id " & msgid & ", granted " & grantedqoslvls & " (" & gqlsize & ")")
    End Sub

    Private Sub mqtt_MqttMsgPublished(ByVal msgid As Integer, ByVal ispub As Boolean) Handles mqtt.MqttMsgPublished
        Console.WriteLine("MqttMsgPublished: id " & msgid & ", " & ispub)
    End Sub

    Private Sub mqtt_MqttMsgPublishReceived(ByVal topic As String, ByVal msg As String, ByVal qoslvl As Short, ByVal dupflag As Boolean, ByVal retain As Boolean) Handles mqtt.MqttMsgPublishReceived
        Console.WriteLine("MqttMsgPublishReceived: " & topic & " = " & msg & " (QoS " & qoslvl & ", dup " & dupflag & ", retain " & retain & ")")
    End Sub

    Private Sub mqtt_ConnectionClosed() Handles mqtt.ConnectionClosed
        Console.WriteLine("ConnectionClosed")
    End Sub

    Private Sub mqtt_MethodError() Handles mqtt.MethodError
        Console.WriteLine("MethodError")
    End Sub

    Private Sub mqtt_GetSetError() Handles mqtt.GetSetError
        Console.WriteLine("GetSetError")
    End Sub

End Module
