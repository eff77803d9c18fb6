using System;
using System.Threading;

namespace prilator
{
    // Searches for Wemo switches for about 10 seconds and prints what was found.
    class Program
    {
        static void Main(string[] args)
        {
            WemoSSDP ssdp = new WemoSSDP();
            Console.WriteLine("StartSSDP: " + ssdp.StartSSDP());
            Thread.Sleep(10000);
            Console.WriteLine("GetWemoSSDPall:\r\n" + ssdp.GetWemoSSDPall());
            Console.WriteLine("GetWemoPort(127.0.0.1): " + ssdp.GetWemoPort("127.0.0.1"));
            Console.WriteLine("StopSSDP: " + ssdp.StopSSDP());
        }
    }
}
