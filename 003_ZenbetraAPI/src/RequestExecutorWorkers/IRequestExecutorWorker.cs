/*
 * Turns a RequestData into a raw HttpResponseMessage, asynchronously and with a cancellation
 * token.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Zenbetra.API.RequestExecutorWorkers
{
        public interface IRequestExecutorWorker
    {
        Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken);
    }
}
