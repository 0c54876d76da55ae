using System.Collections.Concurrent;

namespace BinanceAPI.Clients.Models.ApiLimits
{
	/// <summary>
	/// Kinds of events the limiter reports to its listener.
	/// </summary>
	public enum BinanceApiLimiterNotificationType
	{
		LimitReached,
		TooManyRequests
	}
}
