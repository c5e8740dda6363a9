using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Polly;
using Zenbetra.API.ResponseValidators;

namespace Zenbetra.API.RequestExecutorWorkers
{
    /// <summary>
    /// Like RetryRequestExecutorWorker, with RETRIES retries that wait 2, 4, 8... seconds before
    /// each.
    /// </summary>
    public class ExponentialBackoffRequestExecutorWorker : IRequestExecutorWorker
    {
        public const int RETRIES = 3;

        private readonly IRequestExecutorWorker _inner;
        private readonly IResponseValidator _responseValidator;
        private readonly IProxyHandler _proxyHandler;

        public ExponentialBackoffRequestExecutorWorker(IRequestExecutorWorker inner, IResponseValidator responseValidator, IProxyHandler proxyHandler)
        {
            _inner = inner;
            _responseValidator = responseValidator;
            _proxyHandler = proxyHandler;
        }

        public Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken)
        {
            return Policy
                .Handle<HttpRequestException>()
                .OrResult<HttpResponseMessage>(message => !_responseValidator.Verify(message))
                .WaitAndRetryAsync(RETRIES, attempt => TimeSpan.FromSeconds(Math.Pow(2, attempt)), (outcome, wait) =>
                {
                    if (outcome.Exception != null)
                        _proxyHandler.HintProxyChange(false);
                })
                .ExecuteAsync(token => _inner.ExecuteAsync(requestData, token), cancellationToken);
        }
    }
}
