using System;
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;

// ReSharper disable All

namespace 낣
{
	/// <summary>
	/// Match result in the hyphenated field style; it fills the IHuobiTradeInfo shape but carries no side,
	/// account or client order id.
	/// </summary>
	internal class HuobiGlobalMatchResult : HuobiOrderEventBase, IHuobiTradeInfo
	{
		[JsonProperty("price")]
		public double? Price { get; set; }

		/// <summary>
		/// Size is exposed read-only from filledAmount so IHuobiTradeInfo consumers see the same name as on
		/// trade updates.
		/// </summary>
		public double? Size
		{
			get
			{
				return filledAmount;
			}
		}

		[JsonProperty("trade-id")]
		public long TradeId { get; set; }

		[JsonProperty("created-at")]
		public long? createdAtTimestamp;

		[JsonProperty("filled-amount")]
		public double filledAmount;

		[JsonProperty("filled-fees")]
		public double Fee { get; set; }

		[JsonProperty("fee-currency")]
		public string FeeCurrency { get; set; }

		[JsonProperty("symbol")]
		public string Symbol { get; set; }

		[JsonProperty("order-id")]
		public long OrderId { get; set; }

		public DateTime? TradeTime
		{
			get
			{
				return 낰.HuobiConverter.낿(createdAtTimestamp);
			}
		}

		/// <summary>
		/// Always null here; callers must take the side from elsewhere.
		/// </summary>
		public HoubiGlobalSide? Side
		{
			get
			{
				return null;
			}
		}

		/// <summary>
		/// Explicit implementation, so AccountId is visible only through the IHuobiTradeInfo interface.
		/// </summary>
		string IHuobiTradeInfo.AccountId
		{
			get
			{
				return null;
			}
		}

		public string ClientOrderId
		{
			get
			{
				return null;
			}
		}
	}
}
