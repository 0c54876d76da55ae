using System;
using Newtonsoft.Json;
using Tradeitem = 낰.TradeItem;

namespace HuobiGlobalFullVendor.Protocol.REST
{
	/// <summary>
	/// Information about trade
	/// </summary>
	internal class HuobiTrade
	{
		/// <summary>
		/// Time when trade was created
		/// </summary>
		[JsonProperty("ts")]
		public long TimeStamp { get; set; }

		/// <summary>
		/// Converts the "ts" value, read as Unix milliseconds, to UTC. For example, 1000 becomes
		/// 1970-01-01 00:00:01 UTC.
		/// </summary>
		public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(TimeStamp).UtcDateTime;
		
		/// <summary>
		/// Trade identifier
		/// </summary>
		[JsonProperty("id")]
		public string TradeId { get; set; }

		/// <summary>
		/// Trade info
		/// </summary>
		[JsonProperty("data")]
		public Tradeitem[] Trades { get; set; }
	}
}
