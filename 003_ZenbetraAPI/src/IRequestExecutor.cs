using System.Threading.Tasks;

namespace Zenbetra.API
{
    /// <summary>
    /// An abstraction of the TAPI library to allow the external caller to send HTTP requests to the TAPI server.
    /// </summary>
    public interface IRequestExecutor
    {
        /// <summary>
        /// Get the TAPI response without an object.
        /// </summary>
        /// <param name="requestData">
        /// The prepopulated <see cref="RequestData"/>.
        /// </param>
        /// <returns>
        /// The TAPI <see cref="Response"/> from the request.
        /// </returns>
        Response GetResult(RequestData requestData);
        /// <summary>
        /// Get the TAPI response with an object.
        /// </summary>
        /// <typeparam name="T">
        /// The type of object to return in the TAPI response.
        /// </typeparam>
        /// <param name="requestData">
        /// The prepopulated <see cref="RequestData"/>.
        /// </param>
        /// <returns>
        /// The TAPI <see cref="Response{T}"/> for the given type.
        /// </returns>
        Response<T> GetResult<T>(RequestData requestData);

        /// <summary>
        /// Get the asynchronous TAPI response without an object. 
        /// </summary>
        /// <param name="requestData">
        /// The prepopulated <see cref="RequestData"/>.
        /// </param>
        /// <returns>
        /// The TAPI <see cref="Response"/> from the request.
        /// </returns>
        Task<Response> GetResultAsync(RequestData requestData);
        /// <summary>
        /// Get the asynchronous TAPI response with an object.
        /// </summary>
        /// <typeparam name="T">
        /// The type of object to return in the TAPI response.
        /// </typeparam>
        /// <param name="requestData">
        /// The prepopulated <see cref="RequestData"/>.
        /// </param>
        /// <returns>
        /// The TAPI <see cref="Response{T}"/> for the given type.
        /// </returns>
        Task<Response<T>> GetResultAsync<T>(RequestData requestData);
    }
}
