using System.Net.Http;

namespace Zenbetra.API.ResponseValidators
{
    /// <summary>
    /// Provides the method used to verify a given <see cref="System.Net.Http.HttpResponseMessage"/> exists.
    /// </summary>
    public interface IResponseValidator
    {
        /// <summary>
        /// The delegate that is called when a response has been validated.
        /// </summary>
        ResponseVerifiedDelegate OnResponseVerified { get; set; }

        /// <summary>
        /// Under normal processing conditions, verify the given <see cref="System.Net.Http.HttpResponseMessage"/> returning true if such an object has been returned.
        /// </summary>
        /// <param name="message">
        /// The response to verify.
        /// </param>
        /// <returns>
        /// True if the message is valid, other false.
        /// </returns>
        bool Verify(HttpResponseMessage message);
    }

    /// <summary>
    /// Provides the delegate used when a response has been verified.
    /// </summary>
    /// <param name="responseValid">
    /// True if the response is valid, otherwise false.
    /// </param>
    public delegate void ResponseVerifiedDelegate(bool responseValid);
}
