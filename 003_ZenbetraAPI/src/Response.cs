/*
 * Carries a call's raw body, with null standing for failure. IsSuccessful tests for null, and
 * RawResponse turns null into an empty string. The public string constructor refuses null, so only
 * the parameterless constructor produces a failure.
 */
using System;

namespace Zenbetra.API
{
    public class Response
    {
        private readonly string rawResponse;

        public bool IsSuccessful
        {
            get { return rawResponse != null; }
        }

        public string RawResponse
        {
            get { return rawResponse ?? ""; }
        }

        public Response()
        {
            rawResponse = null;
        }

        public Response(string rawResponse)
        {
            this.rawResponse = rawResponse ?? throw new ArgumentNullException("rawResponse");
        }

        /// <summary>
        /// Takes over another response's body, or its failure.
        /// </summary>
        protected Response(Response response)
        {
            // Copies the other response's field directly, so a failed response stays failed, and
            // an empty body stays a success.
            rawResponse = response.rawResponse;
        }
    }
}
