/*
 * A null body marks failure: the empty constructor gives IsSuccessful false and RawResponse "",
 * while any string, even an empty one, means success.
 */
using System;
namespace ElveNix.API
{
	public class Response
	{
		private readonly string rawResponse;

		public bool IsSuccessful
		{
			get { return this.rawResponse != null; }
		}

		public string RawResponse
		{
			get { return this.rawResponse ?? ""; }
		}

		public Response()
		{
			this.rawResponse = null;
		}

		public Response(string rawResponse)
		{
			this.rawResponse = rawResponse ?? throw new ArgumentNullException("rawResponse");
		}
	}
}
