/*
 * Sends a RequestData through a pooled HttpClient and wraps the body in a Response when the
 * request's validator accepts the reply. Otherwise the Response is empty and the body is never
 * read. ExecuteAsync and GetClient are virtual, so the sending step can be replaced.
 */
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace ElveNix.API
{
    public class RequestExecutor : IRequestExecutor
    {
        public Response GetResult(RequestData requestData)
        {
            // Blocks until the async call finishes; failures come out wrapped in an
            // AggregateException.
            return GetResultAsync(requestData).Result;
        }

        public async Task<Response> GetResultAsync(RequestData requestData)
        {
            HttpResponseMessage httpResponse = await ExecuteAsync(requestData, CancellationToken.None);

            if (requestData.ResponseValidator.Verify(httpResponse))
                return new Response(await httpResponse.Content.ReadAsStringAsync());
            else
                return new Response();
        }

        public virtual async Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken)
        {
            var client = GetClient(requestData.BaseAddress, requestData.Timeout);
            // Path is resolved against the client's BaseAddress; without a payload the request has
            // no content.
            var httpRequest = new HttpRequestMessage(requestData.HttpMethod, requestData.Path);
            if (requestData.Payload != null)
                httpRequest.Content = new StringContent(requestData.Payload, Encoding.UTF8, requestData.MediaType);

            return await client.SendAsync(httpRequest, cancellationToken);
        }

        public virtual HttpClient GetClient(string baseAddress, System.TimeSpan timeout)
        {
            return HttpClientSingleton.GetClient(baseAddress, timeout);
        }
    }
}
