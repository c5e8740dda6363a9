/*
 * Stores an optional timeout on an HttpRequestMessage in its Properties bag, where TimeoutHandler
 * reads it. GetTimeout returns null when nothing was stored or when the stored value is not a
 * TimeSpan, which includes a stored null.
 */
using System;
using System.Net.Http;

namespace ElveNix.Extensions
{
	public static class HttpRequestExtensions
	{
		private static readonly string TimeoutPropertyKey = "RequestTimeout";

		public static void SetTimeout(this HttpRequestMessage request, TimeSpan? timeout)
		{
			if (request == null)
			{
				throw new ArgumentNullException("request");
			}
			request.Properties[TimeoutPropertyKey] = timeout;
		}

		public static TimeSpan? GetTimeout(this HttpRequestMessage request)
		{
			if (request == null)
			{
				throw new ArgumentNullException("request");
			}
			object property;
			if (request.Properties.TryGetValue(TimeoutPropertyKey, out property) && property is TimeSpan)
			{
				var timeout = (TimeSpan)property;
				return new TimeSpan?(timeout);
			}
			return null;
		}
	}
}
