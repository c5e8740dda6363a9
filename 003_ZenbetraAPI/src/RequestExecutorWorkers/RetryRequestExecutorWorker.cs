using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Polly;
using Zenbetra.API.ResponseValidators;

namespace Zenbetra.API.RequestExecutorWorkers
{
    /// <summary>
    /// Sends again while the answer fails validation or the send throws an HttpRequestException,
    /// at most the given number of times, right away unless a wait is given. Returns the last
    /// answer, or throws the last exception.
    /// </summary>
    public class RetryRequestExecutorWorker : IRequestExecutorWorker
    {
        private readonly IRequestExecutorWorker _inner;
        private readonly IResponseValidator _responseValidator;
        private readonly IProxyHandler _proxyHandler;
        private readonly int _retries;
        private readonly Func<int, TimeSpan> _wait;

        public RetryRequestExecutorWorker(IRequestExecutorWorker inner, IResponseValidator responseValidator, IProxyHandler proxyHandler, int retries)
            : this(inner, responseValidator, proxyHandler, retries, attempt => TimeSpan.Zero)
        {
        }

        /// <param name="wait">The wait before the given retry (1, 2...).</param>
        protected RetryRequestExecutorWorker(IRequestExecutorWorker inner, IResponseValidator responseValidator, IProxyHandler proxyHandler, int retries, Func<int, TimeSpan> wait)
        {
            _inner = inner;
            _responseValidator = responseValidator;
            _proxyHandler = proxyHandler;
            _retries = retries;
            _wait = wait;
        }

        public Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken)
        {
            // A failed validation hints the proxy handler itself; a send that threw has no answer
            // to validate, so the hint is given here.
            return Policy
                .Handle<HttpRequestException>()
                .OrResult<HttpResponseMessage>(message => !_responseValidator.Verify(message))
                .WaitAndRetryAsync(_retries, _wait, (outcome, wait) =>
                {
                    if (outcome.Exception != null)
                        _proxyHandler.HintProxyChange(false);
                })
                .ExecuteAsync(token => _inner.ExecuteAsync(requestData, token), cancellationToken);
        }
    }
}
