/*
 * Runs API calls through a buffered background processor and turns the Refit result, or most
 * exceptions, into the response's Content or Error. Invoke pushes the work and then blocks the
 * caller until the work sets an event or the token is cancelled. The work waits on the limiter
 * state, makes the call, and passes the response headers back to that state. After an HTTP 429 it
 * also waits until the next minute.
 */
using System.Diagnostics.CodeAnalysis;
using System.Net;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer.Utils;
using Refit;

namespace BinanceAPI.Clients.Business
{
	internal abstract class BinanceApiLimiterInvoker
	{
		public abstract Task<Models.BinanceResponse<TResult>> Invoke<TResult>(BinanceApiLimiterState state, Func<Task<ApiResponse<TResult>>> func, BinanceApiCallMetadata apiCallMetadata, CancellationToken cancellation);
		/// <summary>
		/// Returns false for a null exception or missing content, and also when JSON parsing
		/// throws. Callers then build the error from the status code and reason phrase instead.
		/// </summary>
		protected static bool TryParseBinanceError(ApiException apiException, [NotNullWhen(true)] out BinanceError? error)
		{
			error = null;
			if (apiException == null || !apiException.HasContent || apiException.Content == null)
				return false;
			try
			{
				error = JsonConvert.DeserializeObject<BinanceError>(apiException.Content);
				return true;
			}
			catch { }
			return false;
		}
	}
	internal class BinanceApiLimiterQueueInvoker : BinanceApiLimiterInvoker
	{
		private readonly Action<string> notifyAction;
		private readonly ActionBufferedProcessor processor;

		public int QueueCount => this.processor.BufferDepth;

		public BinanceApiLimiterQueueInvoker(Action<string> notifyAction)
		{
			this.notifyAction = notifyAction;
			this.processor = new ActionBufferedProcessor();
			this.processor.Start();
		}

		public override Task<Models.BinanceResponse<TResult>> Invoke<TResult>(BinanceApiLimiterState state, Func<Task<ApiResponse<TResult>>> func, BinanceApiCallMetadata apiCallMetadata, CancellationToken cancellation)
		{
			var response = new Models.BinanceResponse<TResult>();
			var manualResetEvent = new ManualResetEvent(false);
			this.processor.Push(() =>
			{
				try
				{
					// The limit check always uses High priority, because Invoke takes no priority
					// of its own.
					state.CheckLimitExceeded(BinanceRequestPriority.High, cancellation).Wait(cancellation);
					var result = func.Invoke().Result;
					state.ProcessHeaders(result.RequestMessage?.RequestUri?.ToString(), result.Headers);
					if (result.IsSuccessStatusCode)
					{
						// A success status can still carry a BinanceError body. A negative code
						// with a non-empty message is copied into Error instead of Content.
						if (result.Content is BinanceError error && error.Code < 0 && !string.IsNullOrEmpty(error.Message))
							response.Error = new BinanceError { Code = error.Code, Message = error.Message };
						else
							response.Content = result.Content;
					}
					else
					{
						if (result.StatusCode == HttpStatusCode.TooManyRequests)
						{
							this.Notify("Too many requests. All requests are freezed until next minute");
							Task.Delay(BinanceApiLimiter.GetTimeToNextMinute(), cancellation).Wait(cancellation);
						}
						if (!TryParseBinanceError(result.Error as ApiException, out var error))
							error = new BinanceError { Code = (int)result.StatusCode, Message = result.ReasonPhrase };
						response.Error = error;
					}
				}
				catch (ApiException ex)
				{
					state?.ProcessHeaders(ex.RequestMessage.RequestUri?.ToString(), ex.Headers);
					if (!TryParseBinanceError(ex, out var error))
						error = new BinanceError { Code = (int)ex.StatusCode, Message = ex.ReasonPhrase };
					response.Error = error;
				}
				catch (TaskCanceledException)
				{
				}
				catch (Exception ex)
				{
					response.Error = new BinanceError { Message = ex.Message };
				}
				finally
				{
					// This is set in finally, so the blocked caller is released on every outcome
					// of the work.
					manualResetEvent.Set();
				}
			});
			// Returns as soon as either handle is signalled. On cancellation, the pushed work may
			// still be running and the response may be empty.
			WaitHandle.WaitAny([manualResetEvent, cancellation.WaitHandle]);
			return Task.FromResult(response);
		}

		void Notify(string text)
		{
			if (this.notifyAction != null)
				this.notifyAction.Invoke(text);
		}
	}
}
