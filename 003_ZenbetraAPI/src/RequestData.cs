/*
 * Holds everything one API call needs. RequestDataBuilder fills it, and RequestExecutor and its
 * workers read it.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using Zenbetra.API.ResponseValidators;

namespace Zenbetra.API
{
    public class RequestData
    {
        public RequestData()
        {
            Parameters = new List<KeyValuePair<string, string>>();
            AdditionalHeaders = new Dictionary<string, string>();
            // A fresh id for each request, used to pair the start, end and error log lines of one
            // call.
            CallId = Guid.NewGuid().ToString();
            // By default, we read the response content.
            HttpCompletionOption = HttpCompletionOption.ResponseContentRead;
        }

        public string CallId { get; private set; }

        public string Path { get; set; }

        public HttpMethod HttpMethod { get; set; }
        
        /// <summary>
        /// With ResponseHeadersRead instead, the executor skips reading the body.
        /// </summary>
        public HttpCompletionOption HttpCompletionOption { get; set; }

        /// <summary>
        /// A list rather than a dictionary, so a key may repeat, as with several email_id values.
        /// </summary>
        public IList<KeyValuePair<string, string>> Parameters { get; set; }

        public IDictionary<string, string> AdditionalHeaders { get; set; }

        public string Payload { get; set; }
        
        public string MediaType { get; set; }

        /// <summary>
        /// TimeSpan.Zero, the default, means no timed worker is added.
        /// </summary>
        public TimeSpan Deadline { get; set; }

        public ResiliancyPolicy ResiliancyPolicy { get; set; }

        public IResponseValidator ResponseValidator { get; set; }

        public IPayloadValidator PayloadValidator { get; set; }
    }
}
