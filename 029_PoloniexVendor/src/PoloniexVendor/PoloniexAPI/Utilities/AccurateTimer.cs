/*
 * Runs the callback again and again on a background task, sleeping the interval after each call,
 * until Stop cancels the token that Start created. State moves from Inited to Started in Start and
 * back to Inited in Stop. Dispose stops a started timer and drops the callback.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
	internal class AccurateTimer : IDisposable
	{
		public AccurateTimerState State;

		private CancellationTokenSource _cancellationTokenSource;
		private Action _timerCallback;
		/// <summary>
		/// Delay in milliseconds between calls, passed to Thread.Sleep; defaults to 1000.
		/// </summary>
		private int _interval;

		public AccurateTimer(Action action, int interval = 1000)
		{
			_timerCallback = action ?? throw new ArgumentNullException("Action cannot be null.");
			_interval = interval;
			State = AccurateTimerState.Inited;
		}

		/// <summary>
		/// Starts the timer with the specified interval.
		/// </summary>
		public void Start()
		{
			// A repeated Start is a no-op, so only one loop runs per start.
			if (State == AccurateTimerState.Started)
				return;

			// Each start gets a fresh token source, so a loop that has been stopped keeps its
			// cancelled token.
			_cancellationTokenSource = new CancellationTokenSource();
			Task.Factory.StartNew(RunTimer);
			State = AccurateTimerState.Started;
		}

		/// <summary>
		/// Executes the callback repeatedly, waiting the interval after each execution.
		/// </summary>
		private void Run(CancellationToken cancellationToken)
		{
			while (true)
			{
				// Cancellation is checked only before each callback, so the loop ends up to one
				// callback plus one interval after Stop.
				if (cancellationToken.IsCancellationRequested)
					return;

				try
				{
					_timerCallback();
				}
				catch (Exception exception)
				{
					// A failing callback is logged and the loop carries on.
					Core.Instance.Loggers.Log(exception);
				}
				finally
				{
					// Sleeping in finally spaces out failed calls too; the period is callback time
					// plus interval, e.g. 300 ms + 1000 ms = 1300 ms.
					Thread.Sleep(_interval);
				}
			}
		}

		/// <summary>
		/// Stop the timer.
		/// </summary>
		public void Stop()
		{
			if (_cancellationTokenSource != null)
			{
				_cancellationTokenSource.Cancel();
				_cancellationTokenSource = null;
			}
			State = AccurateTimerState.Inited;
		}

		/// <summary>
		/// Stops the timer and do the internal cleaning.
		/// </summary>
		public void Dispose()
		{
			if (State == AccurateTimerState.Started)
				Stop();

			_timerCallback = null;
		}

		private void RunTimer()
		{
			Run(_cancellationTokenSource.Token);
		}
	}

	internal class AccurateJsonTimerException : Exception
	{
		public AccurateJsonTimerException(string message) : base(message)
		{
		}
	}
}
