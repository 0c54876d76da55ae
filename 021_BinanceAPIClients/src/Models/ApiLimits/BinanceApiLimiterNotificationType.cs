using System.Collections.Concurrent;

namespace BinanceAPI.Clients.Models.ApiLimits
{
	/// <summary>
	/// Kinds of events the limiter reports to its listener.
	/// </summary>
	public enum BinanceApiLimiterNotificationType
	{
		LimitReached,
		TooManyRequests,

		// The vendor's (022) names: a priority level's limit was reached, or the server refused calls.
		Accepted = LimitReached,
		Exceeded = TooManyRequests,
	}
}
