/*
 * Cancels each request that outlives its timeout and reports that case as a TimeoutException. The
 * limit comes from the request's properties via xWeb2.GetTimeout, or DefaultTimeout when none is
 * stored. A linked token source joins it to the caller's token, so a cancellation by the caller
 * still propagates unchanged.
 */
using static xCore.modLogger;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace xCore
{
    public class TimeoutHandler: DelegatingHandler
    {
        private TimeSpan _DefaultTimeout;
        public TimeoutHandler()
        {
            // Applies to any request that carries no timeout of its own.
            this.DefaultTimeout = TimeSpan.FromSeconds(30);
        }

        public TimeSpan DefaultTimeout
        {
            get { return this._DefaultTimeout; }
            set { this._DefaultTimeout = value; }
        }

        private CancellationTokenSource GetCancellationTokenSource(HttpRequestMessage Request, CancellationToken CancellationToken)
        {
            CancellationTokenSource ReturnValue = null;
            // A per-request value wins over the default, so a request set to 5 seconds is
            // cancelled after 5 seconds even though the default is 30.
            TimeSpan Timeout = xWeb2.GetTimeout(Request) ?? this.DefaultTimeout;

            // An infinite timeout needs no extra source; the request then runs on the caller's own
            // token, and the using block accepts the null.
            if (Timeout == System.Threading.Timeout.InfiniteTimeSpan)
                // No timeout
                ReturnValue = null;
            else
            {
                ReturnValue = CancellationTokenSource.CreateLinkedTokenSource(CancellationToken);
                ReturnValue.CancelAfter(Timeout);
            }

            return ReturnValue;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage Request, CancellationToken CancellationToken)
        {
            HttpResponseMessage ReturnValue;
            try
            {
                Logger.Log("Enter");

                using (CancellationTokenSource Cts = GetCancellationTokenSource(Request, CancellationToken))
                {
                    try
                    {
                        CancellationToken Token = Cts?.Token ?? CancellationToken;
                        ReturnValue = await base.SendAsync(Request, Token).ConfigureAwait(false);
                    }
                    catch (OperationCanceledException ex)
                    {
                        // The caller's token still being uncancelled is taken to mean the timer
                        // fired, so the cancellation is reported as a timeout rather than passed
                        // on.
                        if (!CancellationToken.IsCancellationRequested) // Cancelled due to timeout
                        {
                            throw new TimeoutException();
                        }
                        else // Cancelled by the user
                            throw;
                    }
                }
            }
            catch (Exception exOuter)
            {
                // Every failure, the timeout included, is logged and then rethrown as the same
                // exception.
                Logger.LogException_LogOnly(exOuter);
                throw;
            }
            finally
            {
                Logger.Log("Exit");
            }

            return ReturnValue;
        }
    }

}
