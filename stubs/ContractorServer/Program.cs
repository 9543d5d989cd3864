// Stand-in for the contractor web service: starts ContractorServiceServer as its own program,
// e.g. ContractorServer.exe --port 8085 --user u --password p [--till-data FILE], and serves until Ctrl+C.
using System;
using System.Collections.Generic;
using System.Threading;

namespace ContractorServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            Dictionary<string, string> options = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                options[args[i].TrimStart('-')] = args[i + 1];
            }
            string port;
            string user;
            string password;
            string tillData;
            options.TryGetValue("port", out port);
            options.TryGetValue("user", out user);
            options.TryGetValue("password", out password);
            options.TryGetValue("till-data", out tillData);

            using (ContractorServiceServer server = new ContractorServiceServer(int.Parse(port ?? "0"), user, password))
            {
                if (tillData != null) TillRecorder.Attach(server, tillData);
                server.Start();
                Console.WriteLine(server.Url);
                ManualResetEvent stop = new ManualResetEvent(false);
                Console.CancelKeyPress += (sender, e) => { e.Cancel = true; stop.Set(); };
                stop.WaitOne();
            }
            return 0;
        }
    }
}
