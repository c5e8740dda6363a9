// Stand-in for the remote services the add-in calls (the Zenbetra API and the Sashimi service):
// a small HTTP server on 127.0.0.1 that computes its answers from what it was sent and stored.
// Usage: mono ServiceStandIn.exe <port> <data folder> [parent pid]
// With a parent pid it stops when that process is gone.
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace ServiceStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 2 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: ServiceStandIn.exe <port> <data folder> [parent pid]");
                return 2;
            }
            Directory.CreateDirectory(args[1]);
            var server = new Server(port, args[1]);
            if (args.Length > 2 && int.TryParse(args[2], out int parent))
                new Thread(() => WatchParent(parent, server)) { IsBackground = true }.Start();
            Console.WriteLine($"ServiceStandIn listening on http://127.0.0.1:{port}/ (data: {args[1]})");
            server.Run();
            return 0;
        }

        private static void WatchParent(int pid, Server server)
        {
            while (true)
            {
                Thread.Sleep(1000);
                try
                {
                    if (!Process.GetProcessById(pid).HasExited)
                        continue;
                }
                catch (ArgumentException)
                {
                }
                server.Stop();
                return;
            }
        }
    }
}
