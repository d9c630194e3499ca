/*
 * Adds a per-request timeout to an HttpClient pipeline by linking the caller's token to a source
 * cancelled after DefaultTimeout. Only a cancellation that the caller did not request is turned
 * into TimeoutException, so callers can tell a timeout from their own cancellation. Setting
 * DefaultTimeout to Timeout.InfiniteTimeSpan skips the extra source.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace IOTDevice
{
    public class TimeoutHandler : DelegatingHandler
    {
        public TimeSpan DefaultTimeout { get; set; } = TimeSpan.FromSeconds(15);

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // The using block disposes the linked source after each request, and it accepts the
            // null returned when there is no timeout.
            using (CancellationTokenSource cts = GetCancellationTokenSource(request, cancellationToken))
            {
                try
                {
                    return await base.SendAsync(request, cts?.Token ?? cancellationToken);
                }
                catch (OperationCanceledException) when (!cancellationToken.IsCancellationRequested)
                {
                    // The when filter lets a caller-requested cancellation propagate unchanged;
                    // only the timer's cancellation becomes TimeoutException.
                    throw new TimeoutException();
                }
            }
        }

        private CancellationTokenSource GetCancellationTokenSource(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            TimeSpan timeout = DefaultTimeout;

            if (timeout == Timeout.InfiniteTimeSpan)
            {
                // No need to create a CTS if there's no timeout
                return null;
            }
            else
            {
                // Either the caller's token or the timer cancels the request. With the 10 seconds
                // that PushClient sets, a request still running after 10 seconds is cancelled.
                CancellationTokenSource cts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
                cts.CancelAfter(timeout);
                return cts;
            }
        }
    }
}
