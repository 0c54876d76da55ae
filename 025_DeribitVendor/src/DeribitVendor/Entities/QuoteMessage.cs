/*
 * Holds the best bid and ask, each with price and amount, for one instrument at one timestamp; the
 * JSON amount fields land in AskSize and BidSize.
 */
namespace DeribitVendor.Entities
{
	internal class QuoteMessage
	{
		/// <summary>
		/// Non-nullable, so a JSON null here makes deserialization fail.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("best_ask_price")]
		public decimal AskPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("best_ask_amount")]
		public decimal AskSize { get; set; }

		[Newtonsoft.Json.JsonProperty("best_bid_price")]
		public decimal BidPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("best_bid_amount")]
		public decimal BidSize { get; set; }

		[Newtonsoft.Json.JsonProperty("instrument_name")]
		public string InstrumentName { get; set; }

		[Newtonsoft.Json.JsonProperty("timestamp")]
		public long Timestamp { get; set; }
	}
}
