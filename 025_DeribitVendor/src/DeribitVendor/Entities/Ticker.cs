/*
 * Holds one instrument's ticker snapshot read from JSON, with nested Stats and Greeks objects.
 * Values the feed may leave out or send as null, such as best bid and ask, last price, implied
 * volatilities, funding and delivery price, are nullable, so HasValue tells whether they were
 * supplied. DefaultIV reduces the three volatility fields to a single double.
 */
namespace DeribitVendor.Entities
{
	internal class Ticker
	{
		[Newtonsoft.Json.JsonProperty("index_price")]
		public decimal IndexPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("instrument_name")]
		public string InstrumentName { get; set; }

		[Newtonsoft.Json.JsonProperty("mark_price")]
		public decimal MarkPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("min_price")]
		public decimal MinPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("max_price")]
		public decimal MaxPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("open_interest")]
		public decimal OpenInterest { get; set; }

		[Newtonsoft.Json.JsonProperty("settlement_price")]
		public decimal SettlementPrice { get; set; }

		/// <summary>
		/// Null means no last price was supplied, which is distinct from a price of 0.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("last_price")]
		public decimal? LastPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("state")]
		public InstrumentState State { get; set; }

		/// <summary>
		/// Stays null when the JSON omits "stats"; check before use.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("stats")]
		public TickerStats Stats { get; set; }

		[Newtonsoft.Json.JsonProperty("timestamp")]
		public long Timestamp { get; set; }

		/// <summary>
		/// Null, not 0, marks a missing ask or bid, so test HasValue before using these.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("best_ask_price")]
		public decimal? BestAsk { get; set; }

		[Newtonsoft.Json.JsonProperty("best_ask_amount")]
		public decimal? BestAskAmount { get; set; }

		[Newtonsoft.Json.JsonProperty("best_bid_price")]
		public decimal? BestBid { get; set; }

		[Newtonsoft.Json.JsonProperty("best_bid_amount")]
		public decimal? BestBidAmount { get; set; }

		[Newtonsoft.Json.JsonProperty("interest_rate")]
		public decimal InterestRate { get; set; }

		[Newtonsoft.Json.JsonProperty("underlying_index")]
		public string UnderlyingIndex { get; set; }

		[Newtonsoft.Json.JsonProperty("underlying_price")]
		public decimal UnderlyingPrice { get; set; }

		/// <summary>
		/// Stays null when the JSON omits "greeks", so check before reading any member.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("greeks")]
		public Greeks Greeks { get; set; }

		[Newtonsoft.Json.JsonProperty("ask_iv")]
		public double? AskIV { get; set; }

		[Newtonsoft.Json.JsonProperty("mark_iv")]
		public double? MarkIV { get; set; }

		[Newtonsoft.Json.JsonProperty("bid_iv")]
		public double? BidIV { get; set; }

		public double DefaultIV
		{
			get
			{
				// Takes the first present value in the order ask, bid, mark; e.g. AskIV null,
				// BidIV 55.2, MarkIV 54 returns 55.2. With all three null it returns NaN, which
				// equals nothing, not even itself, so test with double.IsNaN.
				if (AskIV.HasValue)
					return AskIV.Value;
				else if (BidIV.HasValue)
					return BidIV.Value;
				else if (MarkIV.HasValue)
					return MarkIV.Value;
				else
					return double.NaN;
			}
		}

		[Newtonsoft.Json.JsonProperty("current_funding")]
		public decimal? CurrentFunding { get; set; }

		[Newtonsoft.Json.JsonProperty("delivery_price")]
		public decimal? DeliveryPrice { get; set; }

		/// <summary>
		/// Nullable like the other funding fields, so a missing value stays null.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("funding_8h")]
		public decimal? Funding8H { get; set; }
	}
}
