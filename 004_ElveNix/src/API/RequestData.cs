/*
 * Holds everything RequestExecutor needs for one HTTP call. Each instance gets a fresh GUID string
 * as CallId, which can be set only here, while RequestDataBuilder fills the other fields.
 */
using System;
using System.Net.Http;
using ElveNix.API.ResponseValidators;

namespace ElveNix.API
{
	public class RequestData
	{
		public RequestData()
		{
			CallId = Guid.NewGuid().ToString();
		}

		public string BaseAddress { get; set; }
		public TimeSpan Timeout { get; set; }
		public string CallId { get; private set; }
		public string Path { get; set; }
		public HttpMethod HttpMethod { get; set; }
		public string Payload { get; set; }
		public string MediaType { get; set; }
		public IResponseValidator ResponseValidator { get; set; }
	}
}
