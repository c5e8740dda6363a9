/*
 * Tests how ApiClient's request layer behaves when the network or the server misbehaves: retries
 * after error statuses, a refused connection, reuse of pooled HttpClients, and moving on to the
 * next client after a failure. FlakyServer is a local HttpListener that answers scripted status
 * codes and counts requests. RotatingClient swaps in a TwoWayFactory through a static field, so
 * the test can watch which client each request uses.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;
using Zenbetra.API;
using Zenbetra.API.Model.ApiExternal.SyncProgress;
using Zenbetra.API.Model.Scribe.V1.Emails.Status;

namespace Zenbetra.Tests.API
{
    public class ResilienceTests
    {
        static ResilienceTests()
        {
            // Starting the stand-in sets no_proxy for 127.0.0.1 before the first request.
            _ = StandInService.Url;
        }

        /// <summary>
        /// Binding to port 0 lets the OS choose a free port; the listener is stopped so the
        /// returned port can be reused by a server or left closed on purpose.
        /// </summary>
        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>A server that answers the given statuses in turn, then 200; counts the requests.</summary>
        private sealed class FlakyServer : IDisposable
        {
            private readonly HttpListener _listener = new HttpListener();
            /// <summary>
            /// Incremented with Interlocked on the listener thread and read by the test thread.
            /// </summary>
            public int Requests;
            /// <summary>
            /// Field initializers run before the constructor body, so Url is ready when it is added
            /// as a prefix.
            /// </summary>
            public readonly string Url = $"http://127.0.0.1:{FreePort()}/";

            public FlakyServer(params int[] statuses)
            {
                _listener.Prefixes.Add(Url);
                _listener.Start();
                Task.Run(() =>
                {
                    while (_listener.IsListening)
                    {
                        HttpListenerContext context;
                        // GetContext throws once Dispose closes the listener, and returning then
                        // ends the background loop.
                        try { context = _listener.GetContext(); } catch (Exception) { return; }
                        int n = Interlocked.Increment(ref Requests);
                        // n is 1-based. With statuses (503), request 1 gets 503 and request 2 gets
                        // 200; the body is the same whatever the status.
                        context.Response.StatusCode = n <= statuses.Length ? statuses[n - 1] : 200;
                        byte[] body = Encoding.UTF8.GetBytes("{\"synccode\":0}");
                        context.Response.OutputStream.Write(body, 0, body.Length);
                        context.Response.Close();
                    }
                });
            }

            public void Dispose() => _listener.Close();
        }

        private static ApiClient Client(string url) => new ApiClient(new TAPIConfig { BaseAddress = url, ApiToken = "t", Username = Guid.NewGuid().ToString("N") });

        [Fact]
        public async Task Backoff_RetriesAFailingAnswer_RetryOnceGivesUp()
        {
            using (var server = new FlakyServer(503))
            {
                // One 503 followed by 200 gives a successful response after exactly 2 requests.
                var response = await Client(server.Url).SyncProgressAsync(new SyncProgressInput());
                Assert.True(response.IsSuccessful);
                Assert.Equal(2, server.Requests);
            }

            using (var server = new FlakyServer(500, 500, 500))
            {
                var action = new TriggerAction { Action = TriggerActionType.call_api, Method = HttpMethodType.GET, Path = "/hook" };
                // Three 500s are scripted, but the trigger web request stops after 2 requests and
                // reports failure, so it retries at most once.
                var response = await Client(server.Url).ProcessTriggerWebRequestAsync(action);
                Assert.False(response.IsSuccessful);
                Assert.Equal(2, server.Requests);
            }
        }

        [Fact]
        public async Task RefusedConnection_GivesFailedResponse()
        {
            // Nothing listens on the freshly freed port, so the connection is refused; the client
            // turns that into a failed response rather than an exception.
            Assert.False((await Client($"http://127.0.0.1:{FreePort()}/").CheckEndPointAsync()).IsSuccessful);
        }

        [Fact]
        public void PooledClient_IsReusedWithAnExplicitOrTheSystemProxy()
        {
            // With an explicit proxy, two calls to GetClient return the same instance.
            var factory = HttpClientFactoryPool.GetHttpClientFactory(new TAPIConfig { BaseAddress = StandInService.Url, Username = Guid.NewGuid().ToString("N"), ProxyURL = "http://127.0.0.1:3128/" });
            Assert.Same(factory.GetClient(), factory.GetClient());
            factory = HttpClientFactoryPool.GetHttpClientFactory(new TAPIConfig { BaseAddress = StandInService.Url, Username = Guid.NewGuid().ToString("N") });
            factory.MoveToNextClient();
            factory.MoveToNextClient();
            // Without a proxy, the factory still hands back one stable instance after being moved
            // on twice.
            Assert.Same(factory.GetClient(), factory.GetClient());
        }

        /// <summary>Client 0 goes to a closed port, every other one to the stand-in.</summary>
        private sealed class TwoWayFactory : IHttpClientFactory
        {
            /// <summary>
            /// Client 1 has UseProxy set to false so its requests reach the local service directly.
            /// </summary>
            private readonly HttpClient[] _clients =
            {
                new HttpClient { BaseAddress = new Uri($"http://127.0.0.1:{FreePort()}/") },
                new HttpClient(new HttpClientHandler { UseProxy = false }) { BaseAddress = new Uri(StandInService.Url) },
            };
            public int Index;
            /// <summary>
            /// Math.Min keeps any index past 1 on the working client.
            /// </summary>
            public HttpClient GetClient() => _clients[Math.Min(Index, 1)];
            public void MoveToNextClient() => Index++;
        }

        private sealed class RotatingClient : ApiClient
        {
            /// <summary>
            /// GetRequestExecutor receives only the configuration, so the factory is reached
            /// through this static field, which must be set before a RotatingClient is built.
            /// </summary>
            public static TwoWayFactory Factory;
            public RotatingClient() : base(new TAPIConfig()) { }
            protected override IRequestExecutor GetRequestExecutor(ITapiConfig configuration) => new RequestExecutor(Factory);
        }

        [Fact]
        public async Task ProxyRotation_FallsBackToTheNextClient()
        {
            RotatingClient.Factory = new TwoWayFactory();
            var client = new RotatingClient();
            // The first call fails against the closed port and moves the factory on once; the
            // second call uses client 1 and succeeds. An Index of 1 shows a single move and no
            // retry within the failed call.
            Assert.False((await client.CheckEndPointAsync()).IsSuccessful);
            Assert.True((await client.CheckEndPointAsync()).IsSuccessful);
            Assert.Equal(1, RotatingClient.Factory.Index);
        }
    }
}
