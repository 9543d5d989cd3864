// Stand-in for the access-control server's handshake interface: the console start of HandshakeStandIn.
// Usage: HandshakeServer.exe [--port N] [--folder PATH]   (port 0 or none: a free port; no folder: socket only)
using System;
using System.Threading;

namespace HandshakeServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 0;
            string folder = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
                else if (args[i] == "--folder") folder = args[i + 1];
                else { Console.Error.WriteLine("usage: HandshakeServer [--port N] [--folder PATH]"); return 2; }
            }
            using (var server = new HandshakeStandIn(port, folder))
            {
                Console.WriteLine("Handshake stand-in on 127.0.0.1:" + server.Port + (folder != null ? ", folder " + folder : "") + "; Enter (or ending the process) stops it.");
                if (Console.ReadLine() == null) Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
