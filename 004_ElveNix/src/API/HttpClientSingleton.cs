/*
 * Hands out one shared HttpClient per base address and timeout pair, creating it on first request
 * and reusing it afterwards from a thread-safe pool. Each client sends through a TimeoutHandler
 * that enforces the timeout, so the client's own Timeout is switched off. Each client also asks
 * for JSON replies.
 */
using System;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;

namespace ElveNix.API
{
	public static class HttpClientSingleton
	{
		private static ConcurrentDictionary<string, HttpClient> clientPool;

		static HttpClientSingleton()
		{
			clientPool = new ConcurrentDictionary<string, HttpClient>();
		}

		public static HttpClient GetClient(string baseAddress, TimeSpan timeout)
		{
			string key = GetKey(baseAddress, timeout);
			return clientPool.GetOrAdd(key, _ => GetClientInstance(baseAddress, timeout));
		}

		private static HttpClient GetClientInstance(string baseAddress, TimeSpan timeout)
		{
			var handler = new TimeoutHandler();
			handler.DefaultTimeout = timeout;
			handler.InnerHandler = new HttpClientHandler();
			var client = new HttpClient(handler)
			{
				BaseAddress = new Uri(baseAddress),
				Timeout = Timeout.InfiniteTimeSpan,
				DefaultRequestHeaders =
				{
                    Accept = {new MediaTypeWithQualityHeaderValue("application/json")}
				}
			};
			return client;
		}

		private static string GetKey(string baseAddress, TimeSpan timeout)
		{
			return baseAddress + "-" + timeout.TotalMilliseconds.ToString();
		}
	}
}
