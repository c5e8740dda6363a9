// Stands in for starting Outlook with the add-in installed: loads the add-in from its assembly, then reads
// one command a line from standard input until "quit" or the end of the input.
// Usage: mono OutlookRunner.exe [path/to/ZenmeTro.dll] [user@domain]
using System;
using System.IO;

namespace OutlookHost.Runner
{
    static class Program
    {
        static int Main(string[] args)
        {
            var path = args.Length > 0 ? args[0]
                : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "..", "007_ZenmeTro", "src", "bin", "Debug", "net48", "ZenmeTro.dll");
            var runner = new OutlookRunner(Console.Out, args.Length > 1 ? args[1] : "user@example.test");
            // Outlook's process ends with its UI thread, and so do the threads the add-in left running.
            runner.Exited += () =>
            {
                Console.WriteLine("Outlook closed");
                Environment.Exit(0);
            };
            runner.Start(OutlookRunner.FindAddin(Path.GetFullPath(path), "aaZenbetra.AddinModule"));
            Console.WriteLine("commands: " + OutlookRunner.Commands);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                runner.Execute(line);
            }
            runner.Quit();
            return 0;
        }
    }
}
