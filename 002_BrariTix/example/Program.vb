Imports BrariTix

''' <summary>
''' Opens the serial port named on the command line at 9600 8N1, writes a line of text to it,
''' waits a moment and prints what came back.
''' Usage: BrariTix.Example.exe PORT TEXT
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim port As New SerialPort()
        Console.WriteLine("Init: " & port.Init())
        port.PortName = args(0)
        port.BaudRate = 9600
        port.Parity = "N"
        port.DataBits = 8
        port.StopBits = 1
        Console.WriteLine("OpenPort: " & port.OpenPort())
        Console.WriteLine("WriteLine: " & port.WriteLine(args(1)))
        Threading.Thread.Sleep(3000)
        Console.WriteLine("InBufferCount: " & port.InBufferCount)
        Console.WriteLine("ReadExisting: " & port.ReadExisting())
        Console.WriteLine("ClosePort: " & port.ClosePort())
        Console.WriteLine("UnLoad: " & port.UnLoad())
    End Sub

End Module
