using System.Net.Http;

namespace Zenbetra.API.ResponseValidators
{
    public class HttpStatusCodeResponseValidator : IResponseValidator
    {
        public ResponseVerifiedDelegate OnResponseVerified { get; set; }

        public bool Verify(HttpResponseMessage message)
        {
            // Only a 2xx status counts as verified.
            var isVerified = message.IsSuccessStatusCode;
            this.OnResponseVerified?.Invoke(isVerified);
            return isVerified;
        }
    }
}
