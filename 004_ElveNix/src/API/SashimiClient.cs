/*
 * Client for the Sashimi v1 service. Each public method builds a POST to a fixed path under the
 * base address given at construction, serializes the request object as JSON and runs it
 * synchronously through an IRequestExecutor. The returned Response is empty when the validator
 * rejects the reply.
 */
using System;
using System.Net.Http;
using ElveNix.API.Model.Sashimi.V1;


namespace ElveNix.API
{
    public class SashimiClient
    {
        private readonly string baseAddress;

        private IRequestExecutor requestExecutor;

        /// <summary>
        /// Called from the constructor, so an override runs before a derived class's constructor
        /// body and cannot rely on fields that body sets.
        /// </summary>
        protected virtual IRequestExecutor GetRequestExecutor()
        {
            return new RequestExecutor();
        }

        public SashimiClient(string baseAddress)
        {
            this.baseAddress = baseAddress;
            requestExecutor = GetRequestExecutor();
        }

        public Response GetURLs(
            PlainAndHtmlRequest input, TimeSpan timeout,
            Func<HttpResponseMessage, bool> responseValidator = null)
        {
            // Timeout also selects the pooled HttpClient, so each distinct timeout value gets its
            // own client.
            RequestData requestData = GetRequestDataBuilder(responseValidator)
                .Path("/sashimi/v1/plain_and_html")
                .HttpMethod(HttpMethod.Post)
                .Payload(input)
                .BaseAddress(baseAddress)
                .Timeout(timeout)
                .GetResult();

            return requestExecutor.GetResult(requestData);
        }

        public Response GetFeatures(
            FullEmailRequest input, TimeSpan timeout,
            Func<HttpResponseMessage, bool> responseValidator = null)
        {
            RequestData requestData = GetRequestDataBuilder(responseValidator)
                .Path("/sashimi/v1/full_email")
                .HttpMethod(HttpMethod.Post)
                .Payload(input)
                .BaseAddress(baseAddress)
                .Timeout(timeout)
                .GetResult();

            return requestExecutor.GetResult(requestData);
        }

        private RequestDataBuilder GetRequestDataBuilder(
            Func<HttpResponseMessage, bool> responseValidator)
        {
            var requestDataBuilder = new RequestDataBuilder();
            // With no predicate the builder keeps its default check, which accepts only 2xx status
            // codes.
            if (responseValidator != null)
            {
                requestDataBuilder.ResponseValidator(responseValidator);
            }
            return requestDataBuilder;
        }
    }
}
