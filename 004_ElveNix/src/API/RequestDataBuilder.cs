/*
 * Fluent builder that fills one RequestData in place: each setter writes a field and returns the
 * builder, and GetResult hands back that same object. The constructor installs a status-code
 * validator, which a ResponseValidator call replaces, and a null validator of either kind throws
 * ArgumentNullException. Object payloads are turned into JSON here, so RequestExecutor sees only a
 * string and a media type.
 */
using System;
using System.Net.Http;
using Newtonsoft.Json;
using ElveNix.API.Model;
using ElveNix.API.ResponseValidators;

namespace ElveNix.API
{
	public class RequestDataBuilder : IRequestDataBuilder
	{
		private RequestData requestData;

		public RequestDataBuilder()
		{
			requestData = new RequestData();
			SetDefaults();
		}

		public RequestDataBuilder BaseAddress(string baseAddress)
		{
			requestData.BaseAddress = baseAddress;
			return this;
		}

		public RequestDataBuilder Timeout(TimeSpan timeout)
		{
			requestData.Timeout = timeout;
			return this;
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

		public RequestDataBuilder Payload(BaseModel payload)
		{
			// Null properties are omitted, so a PlainAndHtmlRequest with only PlainTextBody set
			// becomes {"plain_text":"..."} with no html field.
			string serializedPayload = JsonConvert.SerializeObject(payload, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
			string mediaType = "application/json";
			return Payload(serializedPayload, mediaType);
		}

		public RequestDataBuilder Payload(string payload, string mediaType)
		{
			requestData.Payload = payload;
			requestData.MediaType = mediaType;
			return this;
		}

		public RequestDataBuilder ResponseValidator(IResponseValidator responseValidator)
		{
			requestData.ResponseValidator = responseValidator ?? throw new ArgumentNullException("responseValidator");
			return this;
		}

		public RequestDataBuilder ResponseValidator(Func<HttpResponseMessage, bool> responseValidatorFunction)
		{
			ResponseValidator(new ResponseValidatorFromFunction(responseValidatorFunction ?? throw new ArgumentNullException("responseValidatorFunction")));
			return this;
		}

		/// <summary>
		/// Returns the live instance, not a copy, so later setter calls on this builder still
		/// change it.
		/// </summary>
		public RequestData GetResult()
		{
			return requestData;
		}

		private void SetDefaults()
		{
			requestData.ResponseValidator = new HttpStatusCodeResponseValidator();
		}

		/// <summary>
		/// Adapts a plain predicate to IResponseValidator and, like the status-code validator,
		/// reports each result to OnResponseVerified when a callback is attached.
		/// </summary>
		private class ResponseValidatorFromFunction : IResponseValidator
		{
			private readonly Func<HttpResponseMessage, bool> responseValidatorFunction;

			public ResponseValidatorFromFunction(Func<HttpResponseMessage, bool> responseValidatorFunction)
			{
				this.responseValidatorFunction = responseValidatorFunction;
			}

			public ResponseVerifiedDelegate OnResponseVerified { get; set; }

			public bool Verify(HttpResponseMessage message)
			{
				var isVerified = this.responseValidatorFunction.Invoke(message);
				this.OnResponseVerified?.Invoke(isVerified);
				return isVerified;
			}
		}
	}
}
