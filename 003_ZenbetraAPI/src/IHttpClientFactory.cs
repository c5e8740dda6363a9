using Polly;
using System.Net.Http;

namespace Zenbetra.API
{
    /// <summary>
    /// Provides the contract used to create an HttpClient.
    /// </summary>
    public interface IHttpClientFactory
    {
        /// <summary>
        /// Create an HttpClient.
        /// </summary>
        HttpClient GetClient();
        /// <summary>
        /// Takes no arguments and returns nothing, so the implementation must track why and when to
        /// switch clients.
        /// </summary>
        void MoveToNextClient();
    }
}
