using System.Net.Sockets;
using System.Text;

namespace PH_AlexaWemo
{
    /// <summary>
    /// A device's HTTP listener: the device number and its listening socket.
    /// </summary>
    public class HTTPSocket
    {
        public int iSocknum;
        public Socket Connection;
    }

    /// <summary>
    /// State of one asynchronous receive: the socket, the bytes of the last read, the text so far
    /// and the device number.
    /// </summary>
    public class StateObject
    {
        public const int BufferSize = 1024;
        public Socket workSocket;
        public byte[] buffer = new byte[BufferSize];
        public StringBuilder sb = new StringBuilder();
        public int iSocknum;
    }
}
