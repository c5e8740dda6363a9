/*
 * A fluent builder that fills one RequestData. Each setter writes a field and returns the builder,
 * so calls chain in any order, except that PayloadValidator must come after Payload. GetResult
 * returns the same instance every time, so builder calls made afterwards still change it. A new
 * builder starts with an HttpStatusCodeResponseValidator, which the ResponseValidator methods
 * replace.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using Newtonsoft.Json;
using Zenbetra.API.Model;
using Zenbetra.API.ResponseValidators;

namespace Zenbetra.API
{
    public class RequestDataBuilder : IRequestDataBuilder
    {
        private readonly RequestData requestData;

        public RequestDataBuilder()
        {
            requestData = new RequestData();
            SetDefaults();
        }

        public RequestDataBuilder Path(string path)
        {
            requestData.Path = path;
            return this;
        }

        public RequestDataBuilder HttpMethod(HttpMethod httpMethod)
        {
            requestData.HttpMethod = httpMethod;
            return this;
        }

        public RequestDataBuilder HttpCompletionOption(HttpCompletionOption httpCompletionOption)
        {
            requestData.HttpCompletionOption = httpCompletionOption;
            return this;
        }
        
        /// <summary>
        /// Appends, so repeated keys are kept in the order they were added.
        /// </summary>
        public RequestDataBuilder AddParameter(string key, string value)
        {
            requestData.Parameters.Add(new KeyValuePair<string, string>(key, value));
            return this;
        }
        
        /// <summary>
        /// Indexer assignment, so setting the same key again overwrites the earlier value.
        /// </summary>
        public RequestDataBuilder SetHeader(string key, string value)
        {
            requestData.AdditionalHeaders[key] = value;
            return this;
        }

        /// <summary>
        /// Serialized with JsonConvert's default settings and sent as application/json. A null
        /// model serializes to the text null, which still counts as a payload.
        /// </summary>
        public RequestDataBuilder Payload(BaseModel payload)
        {
            var serializedPayload = JsonConvert.SerializeObject(payload);
            var mediaType = "application/json";
            return Payload(serializedPayload, mediaType);
        }

        public RequestDataBuilder Payload(string payload, string mediaType)
        {
            requestData.Payload = payload;
            requestData.MediaType = mediaType;
            return this;
        }
        
        public RequestDataBuilder Deadline(TimeSpan deadline)
        {
            requestData.Deadline = deadline;
            return this;
        }
        
        public RequestDataBuilder ResiliancyPolicy(ResiliancyPolicy resiliancyPolicy)
        {
            requestData.ResiliancyPolicy = resiliancyPolicy;
            return this;
        }
        
        public RequestDataBuilder ResponseValidator(IResponseValidator responseValidator)
        {
            // Rejects null, so a request always has a validator to verify against.
            requestData.ResponseValidator = responseValidator ?? throw new ArgumentNullException("responseValidator");
            return this;
        }
        
        /// <summary>
        /// Wraps a plain predicate so that it also raises OnResponseVerified, which the executor
        /// uses to feed proxy hints.
        /// </summary>
        public RequestDataBuilder ResponseValidator(Func<HttpResponseMessage, bool> responseValidatorFunction)
        {
            ResponseValidator(new ResponseValidatorFromFunction(responseValidatorFunction ??
                                                                throw new ArgumentNullException(
                                                                    "responseValidatorFunction")));
            return this;
        }

        public RequestDataBuilder PayloadValidator(IPayloadValidator payloadValidator)
        {
            // Validation runs immediately against the current payload, so this call must follow
            // Payload. A payload set again afterwards is not checked by this validator.
            if (requestData.Payload == null)
                throw new ArgumentException("Attempt to attach PayloadValidator before Payload itself");

            payloadValidator.ValidatePayload(requestData.Payload);
            requestData.PayloadValidator = payloadValidator;
            return this;
        }
        
        public RequestData GetResult()
        {
            return requestData;
        }

        
        private void SetDefaults()
        {
            requestData.ResponseValidator =  new HttpStatusCodeResponseValidator();
        }
        
        
        private class ResponseValidatorFromFunction : IResponseValidator
        {
            private readonly Func<HttpResponseMessage, bool> responseValidatorFunction;
            public ResponseValidatorFromFunction(Func<HttpResponseMessage, bool> responseValidatorFunction)
            {
                this.responseValidatorFunction = responseValidatorFunction;
            }
            public ResponseVerifiedDelegate OnResponseVerified { get; set; }
            /// <summary>
            /// Runs the predicate, then reports the result to any OnResponseVerified subscribers
            /// before returning it.
            /// </summary>
            public bool Verify(HttpResponseMessage message)
            {
                var isValid = responseValidatorFunction(message);
                OnResponseVerified?.Invoke(isValid);
                return isValid;
            }
        }
    }
}
