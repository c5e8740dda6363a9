using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Polly;
using Zenbetra.API.ResponseValidators;

namespace Zenbetra.API.RequestExecutorWorkers
{
    /// <summary>
    /// Sends again, right away, while the answer fails validation or the send throws an
    /// HttpRequestException, at most the given number of times. Returns the last answer, or throws
    /// the last exception.
    /// </summary>
    public class RetryRequestExecutorWorker : IRequestExecutorWorker
    {
        private readonly IRequestExecutorWorker _inner;
        private readonly IResponseValidator _responseValidator;
        private readonly IProxyHandler _proxyHandler;
        private readonly int _retries;

        public RetryRequestExecutorWorker(IRequestExecutorWorker inner, IResponseValidator responseValidator, IProxyHandler proxyHandler, int retries)
        {
            _inner = inner;
            _responseValidator = responseValidator;
            _proxyHandler = proxyHandler;
            _retries = retries;
        }

        public Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken)
        {
            // A failed validation hints the proxy handler itself; a send that threw has no answer
            // to validate, so the hint is given here.
            return Policy
                .Handle<HttpRequestException>()
                .OrResult<HttpResponseMessage>(message => !_responseValidator.Verify(message))
                .RetryAsync(_retries, (outcome, attempt) =>
                {
                    if (outcome.Exception != null)
                        _proxyHandler.HintProxyChange(false);
                })
                .ExecuteAsync(token => _inner.ExecuteAsync(requestData, token), cancellationToken);
        }
    }
}
