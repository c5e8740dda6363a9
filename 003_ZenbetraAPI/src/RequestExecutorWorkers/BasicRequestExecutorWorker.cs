using System;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Zenbetra.API.RequestExecutorWorkers
{
    /// <summary>
    /// Sends the request once, over the factory's current HttpClient.
    /// </summary>
    public class BasicRequestExecutorWorker : IRequestExecutorWorker
    {
        private readonly IHttpClientFactory _httpClientFactory;

        public BasicRequestExecutorWorker(IHttpClientFactory httpClientFactory)
        {
            _httpClientFactory = httpClientFactory;
        }

        public async Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken)
        {
            var client = _httpClientFactory.GetClient();

            // A null Path stays null, so the request goes to the client's BaseAddress itself.
            var requestUri = requestData.Path;
            if (requestData.Parameters.Count > 0)
                requestUri += "?" + string.Join("&", requestData.Parameters.Select(p =>
                    Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value ?? "")));

            var message = new HttpRequestMessage(requestData.HttpMethod, requestUri);
            foreach (var header in requestData.AdditionalHeaders)
                message.Headers.TryAddWithoutValidation(header.Key, header.Value);
            if (requestData.Payload != null)
                message.Content = new StringContent(requestData.Payload, Encoding.UTF8, requestData.MediaType);

            return await client.SendAsync(message, requestData.HttpCompletionOption, cancellationToken).ConfigureAwait(false);
        }
    }
}
