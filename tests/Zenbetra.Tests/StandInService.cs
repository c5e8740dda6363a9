using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Zenbetra.Tests
{
    /// <summary>
    /// Starts the service stand-in (stubs/ServiceStandIn) once per test run on a free port of
    /// 127.0.0.1 with a new data folder, and stops it when the test process ends.
    /// </summary>
    public static class StandInService
    {
        /// <summary>
        /// ExecutionAndPublication runs Start at most once even when several tests read Url in
        /// parallel. If Start throws, the Lazy caches the exception and every later read rethrows
        /// it.
        /// </summary>
        private static readonly Lazy<string> _url = new Lazy<string>(Start, LazyThreadSafetyMode.ExecutionAndPublication);
        private static Process _process;

        static StandInService()
        {
            // The API client's first proxy setup follows the environment; the stand-in is local.
            Environment.SetEnvironmentVariable("no_proxy", "127.0.0.1,localhost");
            Environment.SetEnvironmentVariable("NO_PROXY", "127.0.0.1,localhost");
        }

        /// <summary>Base URL of the running stand-in, e.g. http://127.0.0.1:40123/</summary>
        public static string Url => _url.Value;

        /// <summary>The stand-in's data folder (settings.json, rules.json and what it stores).</summary>
        public static string DataFolder { get; private set; }

        private static string Start()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            // The "N" format gives 32 hex digits with no dashes, so each run gets its own empty
            // folder.
            DataFolder = Path.Combine(Path.GetTempPath(), "standin-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(DataFolder);
            string exe = Path.Combine(Path.GetDirectoryName(typeof(StandInService).Assembly.Location), "ServiceStandIn.exe");
            _process = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\" {port} \"{DataFolder}\" {Process.GetCurrentProcess().Id}")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                RedirectStandardInput = true,
            });
            // Both redirected streams are read asynchronously into empty handlers. The child's
            // output is drained and discarded instead of filling the pipe buffers.
            _process.OutputDataReceived += (s, e) => { };
            _process.ErrorDataReceived += (s, e) => { };
            _process.BeginOutputReadLine();
            _process.BeginErrorReadLine();
            // Both hooks may fire, so Stop can run twice; its catch-all absorbs the second,
            // failing Directory.Delete.
            AppDomain.CurrentDomain.ProcessExit += (s, e) => Stop();
            AppDomain.CurrentDomain.DomainUnload += (s, e) => Stop();

            string url = $"http://127.0.0.1:{port}/";
            // Each probe below may wait up to 2 s, and retries are spaced 100 ms apart until this
            // 30-second deadline.
            var deadline = DateTime.UtcNow.AddSeconds(30);
            while (true)
            {
                try
                {
                    var request = (HttpWebRequest)WebRequest.Create(url);
                    // With a null proxy the probe goes straight to loopback, whatever the
                    // environment sets.
                    request.Proxy = null;
                    request.Timeout = 2000;
                    using (var response = (HttpWebResponse)request.GetResponse())
                        if (response.StatusCode == HttpStatusCode.OK)
                            return url;
                }
                catch (WebException) when (DateTime.UtcNow < deadline && !_process.HasExited)
                {
                    // The catch filter only applies before the deadline while the child is still
                    // running. Otherwise the WebException leaves Start and is cached by the Lazy.
                    Thread.Sleep(100);
                }
            }
        }

        private static void Stop()
        {
            try
            {
                if (_process != null && !_process.HasExited)
                    _process.Kill();
                // Waiting up to 5 s for the child to exit comes before deleting the folder, so the
                // child's files are no longer held open.
                _process?.WaitForExit(5000);
                Directory.Delete(DataFolder, true);
            }
            catch (Exception)
            {
            }
        }
    }
}
