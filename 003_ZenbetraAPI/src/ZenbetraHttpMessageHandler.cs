using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Zenbetra.API
{
    /// <summary>
    /// Adds the client's identity from the config to every request, as headers. The Scribe and
    /// telemetry bodies carry no token, so these headers are how the service knows the caller.
    /// </summary>
    public class ZenbetraHttpMessageHandler : DelegatingHandler
    {
        public const string ApiTokenHeader = "X-Api-Token";
        public const string UserAuthTokenHeader = "X-User-Auth-Token";
        public const string UsernameHeader = "X-Username";
        public const string ClientHeader = "X-Client";
        public const string ClientVersionHeader = "X-Client-Version";

        private readonly ITapiConfig _tapiConfig;

        public ZenbetraHttpMessageHandler(ITapiConfig tapiConfig)
        {
            _tapiConfig = tapiConfig;
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            AddHeader(request, ApiTokenHeader, _tapiConfig.ApiToken);
            AddHeader(request, UserAuthTokenHeader, _tapiConfig.UserAuthToken);
            AddHeader(request, UsernameHeader, _tapiConfig.Username);
            AddHeader(request, ClientHeader, _tapiConfig.Client);
            AddHeader(request, ClientVersionHeader, _tapiConfig.ClientVersion);
            return base.SendAsync(request, cancellationToken);
        }

        private static void AddHeader(HttpRequestMessage request, string name, string value)
        {
            if (!string.IsNullOrEmpty(value))
                request.Headers.TryAddWithoutValidation(name, value);
        }
    }
}
