/*
 * Turns a RequestData into a Response, blocking or as a task, and offers a cancellable call that
 * returns the HttpResponseMessage itself.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ElveNix.API
{
    public interface IRequestExecutor
    {
        Response GetResult(RequestData requestData);
        Task<Response> GetResultAsync(RequestData requestData);

        Task<HttpResponseMessage> ExecuteAsync(RequestData requestData, CancellationToken cancellationToken);
    }
}
