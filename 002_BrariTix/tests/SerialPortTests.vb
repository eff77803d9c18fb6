Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' A serial line: socat joins two pseudo-terminals. The control opens end A; the device at end B
''' is a plain System.IO.Ports.SerialPort. Needs stubs/ptyioctl under LD_PRELOAD (test.sh sets it).
''' </summary>
Friend Class Line
    Implements IDisposable

    ''' <summary>
    ''' Folder where socat puts the symlinks A and B to its two pseudo-terminals; Dispose deletes
    ''' it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "braritix-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Control As New SerialPort()
    Public ReadOnly Device As IO.Ports.SerialPort
    Public GetSetErrors As Integer
    Public MethodErrors As Integer
    Private ReadOnly socat As Process

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' raw with echo=0 passes bytes unchanged and never echoes them back; link= creates the A
        ' and B symlinks in the folder.
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & Dir & "/A pty,raw,echo=0,link=" & Dir & "/B")
        ' Waits up to about 5 s, in 100 ms steps, for socat to create both links.
        For i As Integer = 1 To 50
            If File.Exists(Dir & "/A") AndAlso File.Exists(Dir & "/B") Then Exit For
            Thread.Sleep(100)
        Next
        Device = New IO.Ports.SerialPort(Dir & "/B", 9600)
        ' A device read with nothing to read gives up after 3 s instead of blocking.
        Device.ReadTimeout = 3000
        Device.Open()
        AddHandler Control.GetSetError, Sub() GetSetErrors += 1
        AddHandler Control.MethodError, Sub() MethodErrors += 1
    End Sub

    ''' <summary>Init, then open end A at 9600 8N1.</summary>
    Public Sub Open()
        Assert.Equal(0, Control.Init())
        Control.PortName = Dir & "/A"
        ' One second keeps the test in which ReadLine times out short.
        Control.ReadTimeout = 1000
        Assert.Equal(0, Control.OpenPort())
        Assert.True(Control.IsOpen)
    End Sub

    ''' <summary>What the device received within a second.</summary>
    Public Function DeviceRead() As String
        ' The control's bytes reach the device asynchronously, and ReadExisting returns only what
        ' has arrived, so the wait comes first.
        Thread.Sleep(1000)
        Return Device.ReadExisting()
    End Function

    Public Sub DeviceWrite(ByVal text As String)
        Device.Write(text)
        ' The wait lets the bytes reach end A before the test reads InBufferCount.
        Thread.Sleep(500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The control releases end A before the device closes and socat is killed.
        Control.UnLoad()
        Device.Close()
        socat.Kill()
        socat.WaitForExit()
        Directory.Delete(Dir, True)
    End Sub
End Class

Public Class SerialPortTests

    <Fact>
    Public Sub GetPorts_ListsTheMachinesPorts()
        Dim expected As String = ""
        For Each name As String In IO.Ports.SerialPort.GetPortNames()
            expected &= name & vbCrLf
        Next
        ' GetPorts ends every name with CRLF, including the last, and gives an empty string when
        ' there are no ports.
        Assert.Equal(expected, New SerialPort().GetPorts())
    End Sub

    <Fact>
    Public Sub BeforeInit_EveryMemberGivesItsErrorValue()
        Using line As New Line()
            Dim c As SerialPort = line.Control
            Assert.Equal("ERROR", c.PortName)
            Assert.Equal(-1, c.BaudRate)
            Assert.Equal("ERROR", c.Parity)
            Assert.Equal(-1, c.DataBits)
            Assert.Equal(-1D, c.StopBits)
            Assert.Equal("ERROR", c.Encoding)
            Assert.Equal("ERROR", c.HandShake)
            Assert.Equal("ERROR", c.ParityReplace)
            Assert.Equal(-1, c.InBufferCount)
            Assert.Equal(-1, c.ReadTimeout)
            ' Before Init the string and number getters return "ERROR" or -1 without raising
            ' GetSetError; the three Boolean getters below each raise it.
            Assert.Equal(0, line.GetSetErrors)
            Assert.False(c.IsOpen)
            Assert.False(c.DtrEnable)
            Assert.False(c.CtsHolding)
            Assert.Equal(3, line.GetSetErrors)
            c.PortName = "x"
            c.BaudRate = 9600
            c.Parity = "E"
            c.DtrEnable = True
            ' Each of the four sets before Init raises one GetSetError, adding 4 to the 3.
            Assert.Equal(7, line.GetSetErrors)
            Assert.Equal(1, c.OpenPort())
            Assert.Equal(1, c.Write("x"))
            Assert.Equal(-1, c.ReadByte())
            Assert.Equal("", c.ReadExisting())
            ' Of these four failing calls, only one raises MethodError; UnLoad before Init returns
            ' 1.
            Assert.Equal(1, line.MethodErrors)
            Assert.Equal(1, c.UnLoad())
        End Using
    End Sub

    <Fact>
    Public Sub Properties_SetAndGet()
        Using line As New Line()
            Dim c As SerialPort = line.Control
            Assert.Equal(0, c.Init())
            c.PortName = line.Dir & "/A"
            Assert.Equal(line.Dir & "/A", c.PortName)
            c.BaudRate = 19200
            Assert.Equal(19200, c.BaudRate)
            For Each letter As String In {"E", "M", "O", "S", "N"}
                c.Parity = letter
                Assert.Equal(letter, c.Parity)
            Next
            c.Parity = "x"
            ' An unknown letter sets parity N.
            Assert.Equal("N", c.Parity)
            c.DataBits = 7
            Assert.Equal(7, c.DataBits)
            For Each bits As Decimal In {2D, 1.5D, 1D}
                c.StopBits = bits
                Assert.Equal(bits, c.StopBits)
            Next
            c.StopBits = 3D
            ' An unsupported number sets one stop bit without an error, unlike 0 below, which the
            ' port refuses and which leaves 1.
            Assert.Equal(1D, c.StopBits)
            Assert.Equal(0, line.GetSetErrors)
            ' The port refuses StopBits.None.
            c.StopBits = 0D
            Assert.Equal(1, line.GetSetErrors)
            Assert.Equal(1D, c.StopBits)

            For Each name As String In {"UTF8", "UTF32", "UNICODE", "BINARY", "ASCII"}
                c.Encoding = name.ToLower()
                ' Names are matched without regard to case and read back in capitals.
                Assert.Equal(name, c.Encoding)
            Next
            c.Encoding = "UTF8"
            c.Encoding = "EBCDIC"
            ' An unknown name gives ASCII, not the UTF8 set just before it.
            Assert.Equal("ASCII", c.Encoding)
            For Each name As String In {"RTS", "RTSXONXOFF", "XONXOFF", "NONE"}
                c.HandShake = name
                Assert.Equal(name, c.HandShake)
            Next
            c.HandShake = "RTS"
            c.HandShake = "other"
            ' An unknown name gives NONE, not the RTS set just before it.
            Assert.Equal("NONE", c.HandShake)

            c.ReadTimeout = 1234
            Assert.Equal(1234, c.ReadTimeout)
            c.WriteTimeout = 4321
            Assert.Equal(4321, c.WriteTimeout)
            c.InBufferSize = 8192
            Assert.Equal(8192, c.InBufferSize)
            c.OutBufferSize = 4096
            Assert.Equal(4096, c.OutBufferSize)
            c.DtrEnable = True
            Assert.True(c.DtrEnable)
            c.RtsEnable = True
            Assert.True(c.RtsEnable)
            ' Still only the one error from StopBits 0.
            Assert.Equal(1, line.GetSetErrors)
            ' Mono's SerialPort implements neither ParityReplace, ReceivedBytesThreshold nor
            ' DiscardNull (seen): each set and get gives the control's error path.
            c.ParityReplace = "42"
            c.ParityReplace = "?"
            Assert.Equal("ERROR", c.ParityReplace)
            c.RThreshold = 5
            Assert.Equal(-1, c.RThreshold)
            Assert.Equal(4, line.GetSetErrors)
            c.DiscardNull = True
            Assert.False(c.DiscardNull)
            ' The set and get of DiscardNull add two more errors.
            Assert.Equal(6, line.GetSetErrors)
        End Using
    End Sub

    <Fact>
    Public Sub Writes_ReachTheOtherEnd()
        Using line As New Line()
            line.Open()
            Dim c As SerialPort = line.Control
            Assert.Equal(0, c.Write("plain "))
            Assert.Equal(0, c.WriteLine("line"))
            ' Offset 1 and count 5 write "bytes" out of "xbytesx".
            Assert.Equal(0, c.WriteByteArray(Text.Encoding.ASCII.GetBytes("xbytesx"), 1, 5))
            Assert.Equal(0, c.WriteCharArray("chars".ToCharArray(), 0, 5))
            ' All four writes arrive as one run; WriteLine ends the line with LF alone, not CRLF.
            Assert.Equal("plain line" & vbLf & "byteschars", line.DeviceRead())
            ' A count of 5 from a 2-byte array is out of range and returns 1.
            Assert.Equal(1, c.WriteByteArray(New Byte(1) {}, 0, 5))
        End Using
    End Sub

    <Fact>
    Public Sub Reads_ReturnWhatTheOtherEndWrote()
        Using line As New Line()
            line.Open()
            Dim c As SerialPort = line.Control
            line.DeviceWrite("existing")
            ' All 8 bytes of "existing" are waiting.
            Assert.Equal(8, c.InBufferCount)
            Assert.Equal("existing", c.ReadExisting())

            line.DeviceWrite("a line" & vbLf & "AB0123456789abc")
            ' ReadLine drops the LF; "AB0123456789abc" stays buffered.
            Assert.Equal("a line", c.ReadLine())
            ' ReadChar and ReadByte both return the code as an integer, 65 for A and then 66 for
            ' B.
            Assert.Equal(AscW("A"), c.ReadChar())
            Assert.Equal(AscW("B"), c.ReadByte())
            Dim bytes(9) As Byte
            ' Reads 4 bytes into bytes(2) to bytes(5) and returns the count read, 4.
            Assert.Equal(4, c.ReadByteArray(bytes, 2, 4))
            Assert.Equal("0123", Text.Encoding.ASCII.GetString(bytes, 2, 4))
            Dim chars(9) As Char
            ' Reading continues after "0123", so the three chars are "456".
            Assert.Equal(3, c.ReadCharArray(chars, 0, 3))
            Assert.Equal("456", New String(chars, 0, 3))
            ' Offset 8 plus count 4 passes the 10-byte array, so -1 is returned, and the check
            ' below shows it raised no MethodError.
            Assert.Equal(-1, c.ReadByteArray(bytes, 8, 4))

            ' Drops the rest of the buffer, "789abc".
            Assert.Equal(0, c.DiscardInBuffer())
            Assert.Equal(0, c.InBufferCount)
            Assert.Equal(0, line.MethodErrors)
            ' Nothing more comes: ReadLine gives up after ReadTimeout.
            Assert.Equal("", c.ReadLine())
            Assert.Equal(1, line.MethodErrors)
            Assert.Equal(-1, c.ReadByte())
        End Using
    End Sub

    <Fact>
    Public Sub ClosePort_UnLoad_AndMissingPort()
        Using line As New Line()
            ' Init again releases the port that is open: no handle of it stays with this process.
            Dim openHandles As Integer = Directory.GetFileSystemEntries("/proc/self/fd").Length
            line.Open()
            Assert.Equal(0, line.Control.Init())
            ' The same count after Init shows the descriptor for end A was closed.
            Assert.Equal(openHandles, Directory.GetFileSystemEntries("/proc/self/fd").Length)
            line.Open()
            Dim c As SerialPort = line.Control
            Assert.Equal(0, c.ClosePort())
            Assert.False(c.IsOpen)
            ' Mono's SerialPort does not raise Disposed (seen), so no Disposed event reaches the host.
            Assert.Equal(0, c.UnLoad())
            ' After UnLoad the getters are back to their before-Init values.
            Assert.Equal("ERROR", c.PortName)

            Assert.Equal(0, c.Init())
            c.PortName = line.Dir & "/missing"
            ' A path with no device behind it makes OpenPort return 1.
            Assert.Equal(1, c.OpenPort())
        End Using
    End Sub

End Class
