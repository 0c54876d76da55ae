/*
 * Holds rate-limit figures and a server time value, each nullable and left null unless set.
 */
namespace BybitV5API.API.Models;

public class BybitResponseHeaders
{
	public int? RateLimit { get; set; }

	public int? RateLimitStatus { get; set; }

	public long? RateLimitResetTimestamp { get; set; }

	public long? TimeNow { get; set; }
}
