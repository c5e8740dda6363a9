using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Zenbetra.API.RequestExecutorWorkers
{
    /// <summary>
    /// Cancels the inner worker once the deadline has passed. A deadline that ran out is reported
    /// as an HttpRequestException, like any other request that could not be made.
    /// </summary>
    public class TimedRequestExecutorWorker : IRequestExecutorWorker
    {
        private readonly IRequestExecutorWorker _inner;
        private readonly TimeSpan _deadline;

        public TimedRequestExecutorWorker(IRequestExecutorWorker inner, TimeSpan deadline)
        {
            _inner = inner;
            _deadline = deadline;
        }

        public async Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken)
        {
            using (var deadline = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken))
            {
                deadline.CancelAfter(_deadline);
                try
                {
                    return await _inner.ExecuteAsync(requestData, deadline.Token).ConfigureAwait(false);
                }
                catch (OperationCanceledException e) when (!cancellationToken.IsCancellationRequested)
                {
                    throw new HttpRequestException($"The request did not finish within {_deadline}.", new TimeoutException(e.Message, e));
                }
            }
        }
    }
}
