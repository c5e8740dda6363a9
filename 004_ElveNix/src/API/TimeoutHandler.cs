/*
 * Message handler that puts a deadline on each request, using the per-request timeout set through
 * SetTimeout if there is one and DefaultTimeout otherwise. Cancellation caused by the deadline
 * surfaces as TimeoutException, while cancellation by the caller's own token passes through
 * unchanged.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ElveNix.Extensions;

namespace ElveNix.API
{
	public class TimeoutHandler : DelegatingHandler
	{
		public TimeSpan DefaultTimeout { get; set; } = TimeSpan.FromSeconds(100);

		protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request,
			CancellationToken cancellationToken)
		{
			using (var cts = GetCancellationTokenSource(request, cancellationToken))
			{
				try
				{
					return await base.SendAsync(request, (cts != null) ? cts.Token : cancellationToken);
				}
				catch (OperationCanceledException) when (! cancellationToken.IsCancellationRequested)
				{
					throw new TimeoutException();
				}
			}
		}

		private CancellationTokenSource GetCancellationTokenSource(HttpRequestMessage request,
			CancellationToken cancellationToken)
		{
			TimeSpan timeout = request.GetTimeout() ?? DefaultTimeout;

			if (timeout == Timeout.InfiniteTimeSpan)
			{
				// No need to create a CTS if there's no timeout
				return null;
			}
			else
			{
				// The source is linked so the caller's cancellation still stops the request; a 100
				// second timeout, for example, cancels the token 100 seconds after sending starts.
				var cts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
				cts.CancelAfter(timeout);
				return cts;
			}
		}
	}
}
