/*
 * Runs one call directly. It waits at the state's priority gate, waits out any shared 429 freeze,
 * calls the API, feeds the response headers back into the state and maps the outcome into a
 * BinanceResponse. A 429 starts one shared delay until the next minute, which every call through
 * this invoker honors, and then the call is retried. Exceptions become Error entries instead of
 * propagating.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using Refit;
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI.Clients.Business
{
    internal class BinanceApiLimiterAsyncInvoker : BinanceApiLimiterInvoker
    {
        private readonly Action<string> notifyAction;
        /// <summary>
        /// Non-null only during a 429 freeze; the continuation it holds resets it to null once the
        /// delay ends.
        /// </summary>
        private Task waitingTask;
        private readonly object waitingTaskLocker;
        private readonly BinanceNotificationLimiter tooManyRequestsNotificationLimiter;

        public BinanceApiLimiterAsyncInvoker(Action<string> notifyAction)
        {
            this.notifyAction = notifyAction;
            waitingTaskLocker = new();
            tooManyRequestsNotificationLimiter = new(TimeSpan.FromSeconds(10));
        }

        public override async Task<BinanceResponse<TResult>> Invoke<TResult>(
            BinanceApiLimiterState state,
            Func<Task<ApiResponse<TResult>>> func,
            BinanceApiCallMetadata apiCallMetadata,
            CancellationToken cancellation)
        {
            var result = new BinanceResponse<TResult>();

            try
            {
                await state.CheckLimitExceeded(apiCallMetadata.Priority, cancellation);

                // A cancelled call returns a result with neither Content nor Error.
                if (cancellation.IsCancellationRequested)
                    return result;

                if (waitingTask != null)
                {
                    await waitingTask;
                }

                var response = await func();

                state.ProcessHeaders(response.RequestMessage?.RequestUri?.ToString(), response.Headers);

                if (response.IsSuccessStatusCode)
                {
                    // A request can succeed at the HTTP level yet carry a Binance error body; only
                    // BinanceError content with a negative code and a non-empty message is treated
                    // as a failure.
                    if (response.Content is BinanceError { Code: < 0 } contentError && !string.IsNullOrEmpty(contentError.Message))
                    {
                        result.Error = new BinanceError
                        {
                            Code = contentError.Code,
                            Message = contentError.Message,
                        };
                    }
                    else
                    {
                        result.Content = response.Content;
                    }
                }
                else if (response.StatusCode == HttpStatusCode.TooManyRequests)
                {
                    Task currentWaitingTask;

                    lock (waitingTaskLocker)
                    {
                        // Inside the lock, the first 429 creates the delay and later ones reuse
                        // it, so one freeze covers all concurrent callers; awaiting it also waits
                        // for the reset to null.
                        currentWaitingTask = waitingTask ??
                                             (waitingTask = Task.Delay(BinanceApiLimiter.GetTimeToNextMinute())
                                                 .ContinueWith(
                                                     _ => waitingTask = null));

                        if (tooManyRequestsNotificationLimiter.IsAllowed())
                            Notify("Too many requests. All requests are freezed until next minute");
                    }

                    await currentWaitingTask;

                    // Retries through the full path again, including the priority gate; there is
                    // no attempt count, so each further 429 waits for the next minute again.
                    return await Invoke(state, func, apiCallMetadata, cancellation);
                }
                else
                {
                    // Falls back to the HTTP status code and reason phrase when the exception
                    // yields no Binance error.
                    if (!TryParseBinanceError(response.Error as ApiException, out var error))
                        error = new BinanceError { Code = (int)response.StatusCode, Message = response.ReasonPhrase };

                    result.Error = error;
                }
            }
            catch (ApiException e)
            {
                // Headers of thrown responses still update the used weight.
                state?.ProcessHeaders(e.RequestMessage.RequestUri?.ToString(), e.Headers);

                if (!TryParseBinanceError(e, out var error))
                    error = new BinanceError { Code = (int)e.StatusCode, Message = e.ReasonPhrase };

                result.Error = error;
            }
            catch (TaskCanceledException) when (cancellation.IsCancellationRequested)
            {
            }
            catch (Exception e)
            {
                result.Error = new BinanceError { Message = e.Message };
            }

            return result;
        }

        void Notify(string text) => notifyAction?.Invoke(text);
    }
}
