namespace HuobiGlobalFullVendor
{
	using System;
	using System.Threading;
	using System.Threading.Tasks;
	using TradingPlatform.BusinessLayer;

	/// <summary>
	/// User limiter. Limit client request rate to fit Exchange rules.
	/// </summary>
	internal class UserLimits
	{
		/// <summary>
		/// Each RateLimits instance keeps its own count, so calls sharing a limit must share one
		/// instance.
		/// </summary>
		private RateLimits _getOpenOrder;
		/// <summary>
		/// https://huobiapi.github.io/docs/spot/v1/en/#query-listing
		/// </summary>
		internal RateLimits GetOpenOrder 
		{ 
			get
				{
					return _getOpenOrder;
				}
			set
				{
					_getOpenOrder = value;
				}
		}

		private RateLimits _getTriggerOpenOrder;
		/// <summary>
		/// https://huobiapi.github.io/docs/spot/v1/en/#query-stop-limit-orders
		/// </summary>
		internal RateLimits GetTriggerOpenOrder
		{
			get
				{
					return _getTriggerOpenOrder;
				}
			set
				{
					_getTriggerOpenOrder = value;
				}
		}

		public UserLimits()
		{
			// Both limits allow 36 requests per 2-second window. The two counters are independent.
			GetOpenOrder = new RateLimits(maxNumberOfRequest: 36, interval: TimeSpan.FromSeconds(2));
			GetTriggerOpenOrder = new RateLimits(maxNumberOfRequest: 36, interval: TimeSpan.FromSeconds(2));
		}
	}

	/// <summary>
	/// Limiter. Limit client request rate to fit rule.
	/// </summary>
	internal class RateLimits
	{
		/// <summary>
		/// Counts requests in fixed windows that start at the first request after the previous
		/// window ended, not in a sliding window.
		/// </summary>
		private readonly int _maxNumberOfRequest;
		private readonly TimeSpan _interval;
		private int _currentRequest;
		private DateTime _lastRequest;
		private readonly object _lock = new object();

		/// <summary>
		/// Create new rate limits object with specified max number in time
		/// </summary>
		/// <param name="maxNumberOfRequest">Max number of request in time</param>
		/// <param name="interval">Specified interval</param>
		public RateLimits(int maxNumberOfRequest, TimeSpan interval)
		{
			_maxNumberOfRequest = maxNumberOfRequest;
			_interval = interval;
		}

		/// <summary>
		/// Count a request, waiting first if the limit of the current interval is reached.
		/// </summary>
		public void Confirm(CancellationToken token)
		{
			// The delay happens while the lock is held, so every other caller of this instance
			// waits as well.
			lock (_lock)
			{
				var now = Core.Instance.TimeUtils.DateTimeUtcNow;

				// The count reaches this branch once the maximum has been recorded. With max 20,
				// the wait happens on the call after the 20th increment in a window.
				if (_currentRequest >= _maxNumberOfRequest)
				{
					var time = now - _lastRequest;
					// Waits out the rest of the window. For example, with a 2 s interval and 0.5 s
					// elapsed, it delays 1.5 s. Cancelling the token throws out of Wait.
					if (time < _interval)
					{
						Task.Delay(_interval - time).Wait(token);
					}

					_currentRequest = 0;
					// The new window starts at the time taken after the wait.
					_lastRequest = Core.Instance.TimeUtils.DateTimeUtcNow;
				}
				else if ((now - _lastRequest) > _interval)
				{
					_currentRequest = 0;
					_lastRequest = now;
				}

				_currentRequest++;
			}
		}
	}

	/// <summary>
	/// Limits for trades history requests
	/// </summary>
	internal class STP
	{
		private RateLimits _getHistoryTrades;
		internal RateLimits GetHistoryTrades
		{
			get
			{
				return _getHistoryTrades;
			}
			set
			{
				_getHistoryTrades = value;
			}
		}

		/// <summary>
		/// Allows 20 requests per 2 seconds for trades history, counted separately from the order
		/// query limits.
		/// </summary>
		public STP()
		{
			//
			// LINK: https://huobiapi.github.io/docs/spot/v1/en/#get-all-orders
			//       20 times per 2 seconds
			//
			GetHistoryTrades = new RateLimits(maxNumberOfRequest: 20, interval: TimeSpan.FromSeconds(2));
		}
	}
}
