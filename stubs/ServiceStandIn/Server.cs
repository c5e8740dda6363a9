// Stand-in for the remote services: the HTTP listener and the routing of requests.
// The Zenbetra API endpoints are in Api.cs, the Sashimi endpoints (/sashimi/...) in Sashimi.cs.
using System;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace ServiceStandIn
{
    partial class Server
    {
        private readonly HttpListener _listener = new HttpListener();

        /// <summary>The data folder given on the command line: settings, rules and stored state.</summary>
        public string DataFolder { get; }

        public Server(int port, string dataFolder)
        {
            DataFolder = dataFolder;
            _listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        }

        public void Run()
        {
            _listener.Start();
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    if (!_listener.IsListening)
                        return;
                    continue;
                }
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        public void Stop()
        {
            _listener.Stop();
        }

        private void Serve(HttpListenerContext context)
        {
            int status = 404;
            string reply = null;
            try
            {
                var request = context.Request;
                string body;
                using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
                    body = reader.ReadToEnd();
                string path = request.Url.AbsolutePath;
                if (path.StartsWith("/sashimi/"))
                    HandleSashimi(path, body, ref status, ref reply);
                else
                    HandleApi(request.HttpMethod, path, request.QueryString, request.Headers, body, ref status, ref reply);
            }
            catch (Exception e)
            {
                status = 500;
                reply = Newtonsoft.Json.JsonConvert.SerializeObject(new { code = "INTERNAL_ERROR", message = e.Message });
            }
            Console.WriteLine($"{context.Request.HttpMethod} {context.Request.Url.PathAndQuery} -> {status}");
            try
            {
                context.Response.StatusCode = status;
                context.Response.ContentType = "application/json";
                byte[] bytes = Encoding.UTF8.GetBytes(reply ?? "");
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
            catch (Exception)
            {
                // The client went away.
            }
        }

        /// <summary>Answers /sashimi/... (Sashimi.cs). Leaves status 404 and reply null when unset.</summary>
        partial void HandleSashimi(string path, string body, ref int status, ref string reply);

        /// <summary>Answers the Zenbetra API paths (Api.cs).</summary>
        partial void HandleApi(string method, string path, NameValueCollection query, NameValueCollection headers, string body, ref int status, ref string reply);
    }
}
