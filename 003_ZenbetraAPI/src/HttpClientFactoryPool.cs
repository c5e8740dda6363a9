/*
 * Hands out HttpClient instances through two cached layers: one IHttpClientFactory per
 * ITapiConfig, and one HttpClient per config plus the proxy setup of its innermost handler. Each
 * factory keeps an index from 0 to 3 that selects a proxy strategy. MoveToNextClient advances the
 * index, and the next GetClient builds a handler chain for the new strategy, which the client pool
 * maps to an existing or a new HttpClient. Clients are cached by proxy identity rather than by
 * handler instance, so repeated GetClient calls with an unchanged setup reuse one client and drop
 * the freshly built handlers. A ProxyURL in the config overrides the rotation.
 */
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Threading;
using NLog;

namespace Zenbetra.API
{
    public static class HttpClientFactoryPool
    {
        private static readonly ILogger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Keyed by the config object's own Equals and GetHashCode. Configs that are equal under
        /// those share one factory and therefore one proxy index.
        /// </summary>
        private static readonly ConcurrentDictionary<ITapiConfig, IHttpClientFactory> Factories =
            new ConcurrentDictionary<ITapiConfig, IHttpClientFactory>();

        /// <summary>
        /// Gets a new instance of an HttpClientFactory. If there is already an instance of HttpClientFactory for the specific configuration,
        /// that one will be returned.
        /// </summary>
        /// <param name="config">The TAPI Config.</param>
        /// <returns>HttpClientFactory instance.</returns>
        public static IHttpClientFactory GetHttpClientFactory(ITapiConfig config)
        {
            Logger.Log(LogLevel.Debug, "Obtaining an HttpClientFactory from the pool.");
            // GetOrAdd may run the lambda more than once under contention, but only one factory is
            // stored and returned to every caller.
            return Factories.GetOrAdd(config, tapiConfig =>
            {
                Logger.Log(LogLevel.Info, "Creating a new HttpClientFactory for the pool because of a unique TAPI config.");
                return new HttpClientFactory(config);
            });
        }

        /// <summary>
        /// Strongly-typed HttpClientFactory, cycling through 4 proxy settings.
        /// </summary>
        private class HttpClientFactory : IHttpClientFactory
        {
            private static readonly ILogger Logger = LogManager.GetCurrentClassLogger();

            private readonly ITapiConfig _tapiConfig;
            /// <summary>
            /// Number of strategies in GetHttpClientHandlerWithDefaultProxyCycling. It must match
            /// that method's cases 0 to 3, or the default branch throws.
            /// </summary>
            private const int PROXY_LIMIT = 4;
            /// <summary>
            /// Starts at 0, the default proxy with network credentials. It is not locked here;
            /// ProxyHandler serializes its own calls to MoveToNextClient.
            /// </summary>
            private int _currentIndex;
            /// <summary>
            /// Lazy, so the system proxy is looked up once per factory. Every strategy-2 handler
            /// then gets the same proxy instance and therefore the same pool key.
            /// </summary>
            private readonly Lazy<IWebProxy> _systemProxy = new Lazy<IWebProxy>(WebRequest.GetSystemWebProxy);
            /// <summary>
            /// The first explicit proxy built by this factory, kept so that later handlers reuse
            /// the same instance.
            /// </summary>
            private WebProxy _explicitProxy;

            public HttpClientFactory(ITapiConfig tapiConfig)
            {
                _tapiConfig = tapiConfig;
            }

            public void MoveToNextClient()
            {
                // Wraps around: 3 moves back to 0, so repeated failures cycle through 0, 1, 2, 3,
                // 0.
                _currentIndex = (_currentIndex + 1) % PROXY_LIMIT;
            }

            /// <summary>
            /// Returns an HttpClient from the pool, relative to the _currentIndex of the HttpClientFactory.
            /// Creates a new one if it doesn't already exist.
            /// </summary>
            /// <returns></returns>
            public HttpClient GetClient()
            {
                Logger.Info("Using Client with Proxy Setting: {0}",_currentIndex);
                // A new handler chain is built on every call. The pool uses it only when no client
                // exists yet for this config and proxy setup.
                var messageHandler =
                    new ZenbetraHttpMessageHandler(_tapiConfig) {InnerHandler = GetHttpClientHandler(_currentIndex)};
                return HttpClientPool.GetHttpClient(_tapiConfig, messageHandler);
            }

            private HttpClientHandler GetHttpClientHandler(int proxy)
            {
                // When ProxyURL is set, the index is ignored, so MoveToNextClient has no effect on
                // which proxy is used.
                if (!String.IsNullOrWhiteSpace(_tapiConfig.ProxyURL))
                    return GetHttpClientHandlerWithProxy();

                return GetHttpClientHandlerWithDefaultProxyCycling(proxy);
            }

            private HttpClientHandler GetHttpClientHandlerWithDefaultProxyCycling(int proxy)
            {
                switch (proxy)
                {
                    // Strategy 0 uses the process-wide default proxy with the current user's
                    // network credentials. The credentials are set on that shared proxy object
                    // itself.
                    case 0:
                        var defaultClient = new HttpClientHandler();
                        defaultClient.Proxy = WebRequest.DefaultWebProxy;
                        defaultClient.UseProxy = true;
                        defaultClient.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        return defaultClient;
                    // Strategy 1 connects directly, with no proxy.
                    case 1:
                        return new HttpClientHandler()
                        {
                            UseProxy = false
                        };
                    // Strategy 2 uses the system proxy from the cached Lazy, which is also given
                    // the default network credentials.
                    case 2:
                        var systemClient = new HttpClientHandler();
                        systemClient.Proxy = _systemProxy.Value;
                        systemClient.UseProxy = true;
                        systemClient.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        return systemClient;
                    // Strategy 3 uses the default proxy without touching its credentials.
                    case 3:
                        return new HttpClientHandler()
                        {
                            Proxy = WebRequest.DefaultWebProxy,
                            UseProxy = true
                        };
                    default:
                        throw new ArgumentException("Proxy index our of range.");
                }
            }

            private HttpClientHandler GetHttpClientHandlerWithProxy()
            {
                WebProxy proxy;
                // Credentials are attached only when a username is configured. The true argument
                // (bypassOnLocal) sends local addresses directly.
                if (string.IsNullOrEmpty(_tapiConfig.ProxyUsername))
                {
                    proxy = new WebProxy(_tapiConfig.ProxyURL, true, null);
                }
                else
                {
                    ICredentials credentials = new NetworkCredential(_tapiConfig.ProxyUsername, _tapiConfig.ProxyPwd);
                    proxy = new WebProxy(_tapiConfig.ProxyURL, true, null, credentials);
                }
                // Keeps whichever proxy was stored first. The first call stores its own proxy and
                // gets null back; later calls get the stored proxy and drop theirs. Sharing one
                // instance makes every handler equal under TapiHandlerMash, so a single pooled
                // client serves this config.
                proxy = Interlocked.CompareExchange(ref _explicitProxy, proxy, null) ?? proxy;
                return new HttpClientHandler
                {
                    Proxy = proxy,
                    UseProxy = true //always use proxy credentials
                };
            }
        }

        /// <summary>
        /// Strongly-typed HttpClientPool, caching one HttpClient per TAPI config and proxy setup.
        /// </summary>
        private static class HttpClientPool
        {
            private static readonly string LibraryVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();

            private static readonly ILogger Logger = LogManager.GetCurrentClassLogger();

            /// <summary>
            /// Keyed by config plus proxy identity rather than by handler instance, so a client
            /// outlives the handler chains built after it.
            /// </summary>
            private static readonly ConcurrentDictionary<TapiHandlerMash, HttpClient> Clients =
                new ConcurrentDictionary<TapiHandlerMash, HttpClient>();

            public static HttpClient GetHttpClient(ITapiConfig config, HttpMessageHandler handler)
            {
                var key = new TapiHandlerMash(config, GetHttpClientHandlerInChain(handler));
                Logger.Log(LogLevel.Debug, "Obtaining an HttpClient from the pool.");
                // On a miss, the client is created with the handler chain passed in, the config's
                // base address and a JSON Accept header. On a hit, that chain goes unused.
                return Clients.GetOrAdd(key, _ =>
                {
                    Logger.Log(LogLevel.Info,
                        "Creating a new HttpClient for the pool because of a unique TAPI config and HttpClientHandler setup.");
                    return new HttpClient(handler)
                    {
                        BaseAddress = new Uri(config.BaseAddress),
                        DefaultRequestHeaders =
                        {
                            Accept = {new MediaTypeWithQualityHeaderValue("application/json")}
                        }
                    };
                });
            }
            
            /// <summary>
            /// Follows DelegatingHandler.InnerHandler links down to the HttpClientHandler that
            /// holds the proxy settings. A chain that ends with any other handler gives null.
            /// </summary>
            private static HttpClientHandler GetHttpClientHandlerInChain(HttpMessageHandler handler)
            {
                if (handler is HttpClientHandler directHandler)
                    return directHandler;

                if (handler is DelegatingHandler delegatingHandler)
                    return GetHttpClientHandlerInChain(delegatingHandler.InnerHandler);
                
                return null; // Unexpected
            }

            /// <summary>
            /// Immutable class representing the identifiers required to mash for a unique HttpClient.
            /// </summary>
            private class TapiHandlerMash : IEquatable<TapiHandlerMash>
            {
                public TapiHandlerMash(ITapiConfig config, HttpClientHandler handler)
                {
                    Config = config;
                    Handler = handler;
                }

                private ITapiConfig Config { get; }
                private HttpClientHandler Handler { get; }

                /// <summary>
                /// Two handlers count as the same when UseProxy and Proxy are equal. Proxy equality
                /// is by reference unless the proxy type overrides Equals.
                /// </summary>
                public bool Equals(TapiHandlerMash other)
                {
                    if (other is null) return false;
                    if (ReferenceEquals(this, other)) return true;
                    // Config is compared with object.Equals, so two config objects match whenever
                    // the config type considers them equal.
                    return Equals(Config, other.Config) 
                           && Equals(Handler.UseProxy, other.Handler.UseProxy)
                           && Equals(Handler.Proxy, other.Handler.Proxy);
                }

                public override bool Equals(object obj)
                {
                    if (obj is null) return false;
                    if (ReferenceEquals(this, obj)) return true;
                    if (obj.GetType() != GetType()) return false;
                    return Equals((TapiHandlerMash) obj);
                }

                public override int GetHashCode()
                {
                    unchecked
                    {
                        // XOR of the three parts. Equal keys always hash alike, because the same
                        // three values feed both Equals and this hash.
                        return (Config != null ? Config.GetHashCode() : 0) ^
                               (Handler != null ? Handler.UseProxy.GetHashCode() : 0) ^
                               (Handler?.Proxy != null ? Handler.Proxy.GetHashCode() : 0);
                    }
                }
            }
        }
    }
}
