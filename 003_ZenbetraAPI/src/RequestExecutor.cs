/*
 * Runs a RequestData through a chain of workers and turns the outcome into a Response. The
 * innermost worker is DefaultWorker, which is this executor by default; its ExecuteAsync sends
 * through a BasicRequestExecutorWorker over the injected factory. The resiliency policy may wrap
 * that worker in a retry or backoff worker, and a non-zero Deadline wraps everything in a timed
 * worker. Every call subscribes the ProxyHandler to the request's validator, so each verification
 * hints at a proxy change, and a final failure forces one.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using NLog;
using Zenbetra.API.RequestExecutorWorkers;
using Zenbetra.API.ResponseValidators;

namespace Zenbetra.API
{
    public class RequestExecutor : IRequestExecutor, IRequestExecutorWorker
    {
        private static readonly ILogger Logger = LogManager.GetCurrentClassLogger();

        private readonly IHttpClientFactory _httpClientFactory;
        private readonly IProxyHandler _proxyHandler;

        /// <summary>
        /// A replaceable innermost sender, captured once at the start of each call.
        /// </summary>
        public IRequestExecutorWorker DefaultWorker { private get; set; }

        public RequestExecutor(IHttpClientFactory httpClientFactory)
        {
            _httpClientFactory = httpClientFactory;
            DefaultWorker = this;
            _proxyHandler = GetProxyHandler(httpClientFactory);
        }

        public virtual IProxyHandler GetProxyHandler(IHttpClientFactory httpClientFactory)
        {
            return new ProxyHandler(httpClientFactory);
        }

        protected void ConnectProxyHandlerToResponseValidator(IResponseValidator responseValidator)
        {
            // Adds a subscription on every call, so running the same RequestData twice subscribes
            // the handler twice.
            responseValidator.OnResponseVerified += _proxyHandler.HintProxyChange;
        }

        public Response GetResult(RequestData requestData)
        {
            // Blocks on the async path, so exceptions surface wrapped in an AggregateException.
            return GetResultAsync(requestData).Result;
        }

        public async Task<Response> GetResultAsync(RequestData requestData)
        {
            var worker = DefaultWorker;

            //Connect the response validator to our proxy handler
            ConnectProxyHandlerToResponseValidator(requestData.ResponseValidator);

            var resiliancyPolicy = requestData.ResiliancyPolicy;
            // RetryOnce and RetryTwice pass 1 and 2 retries. ExponentialBackoff uses its own
            // worker. Any other policy sends the request once.
            if (resiliancyPolicy.Equals(ResiliancyPolicy.RetryOnce))
                worker = new RetryRequestExecutorWorker(worker, requestData.ResponseValidator, _proxyHandler, 1);
            else if (resiliancyPolicy.Equals(ResiliancyPolicy.RetryTwice))
                worker = new RetryRequestExecutorWorker(worker, requestData.ResponseValidator, _proxyHandler, 2);
            else if (resiliancyPolicy.Equals(ResiliancyPolicy.ExponentialBackoff))
                worker = new ExponentialBackoffRequestExecutorWorker(worker, requestData.ResponseValidator, _proxyHandler);
            
            if (requestData.Deadline != TimeSpan.Zero)
                worker = new TimedRequestExecutorWorker(worker, requestData.Deadline);

            try
            {
                Logger.Debug("API call started. CallId: {0}, Path: {1}", requestData.CallId, requestData.Path);
                using (var message = await worker.ExecuteAsync(requestData, CancellationToken.None).ConfigureAwait(false))
                {
                    Logger.Debug("API call ended. StatusCode: {0}, CallId: {1}", message.StatusCode, requestData.CallId);
                    // The final message is verified here, which also raises a proxy hint. A
                    // passing check under ResponseHeadersRead returns empty content but still
                    // counts as success.
                    if (requestData.ResponseValidator.Verify(message))
                    {
                        var content = string.Empty;
                        if (requestData.HttpCompletionOption.Equals(HttpCompletionOption.ResponseContentRead))
                            content = await message.Content.ReadAsStringAsync().ConfigureAwait(false);
                        return new Response(content);
                    }
                }
            }
            catch (HttpRequestException e)
            {
                // Only HttpRequestException is caught. Any other exception leaves the method
                // without a forced proxy change.
                Logger.Error(e, "API call could not be made. CallId: {0}, Path: {1}", requestData.CallId, requestData.Path);
            }

            // Reached after a failed verification or a caught HttpRequestException. It rotates the
            // proxy and returns a Response whose IsSuccessful is false.
            _proxyHandler.ForceProxyChange();
            return new Response();
        }

        public Response<T> GetResult<T>(RequestData requestData)
        {
            return GetResultAsync<T>(requestData).Result;
        }

        public async Task<Response<T>> GetResultAsync<T>(RequestData requestData)
        {
            return new Response<T>(await GetResultAsync(requestData).ConfigureAwait(false));
        }

        public virtual async Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken)
        {
            // Creates a new basic worker for each call, over the factory this executor shares with
            // its ProxyHandler.
            var worker = new BasicRequestExecutorWorker(_httpClientFactory);
            return await worker.ExecuteAsync(requestData, cancellationToken).ConfigureAwait(false);
        }
    }
}
