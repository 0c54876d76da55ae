/*
 * Holds one ticker update read from JSON with single-letter keys; every price and volume field is
 * nullable, so a key missing from the payload stays null. The Time property turns the millisecond
 * Unix timestamp into a UTC DateTime.
 */
namespace CryptoComVendor.API.Common
{
	using Newtonsoft.Json;
	using System;

	internal class CryptoComTicker
	{
		[JsonProperty("t")]
		internal long? timestamp;

		[JsonProperty("h")]
		public double? High24 { get; set; }

		[JsonProperty("l")]
		public double? Low24 { get; set; }

		[JsonProperty("a")]
		public double? LastPrice { get; set; }

		[JsonProperty("v")]
		public double? Volume24 { get; set; }

		[JsonProperty("oi")]
		public double? OpenInterest { get; set; }

		[JsonProperty("c")]
		public double? Change24 { get; set; }

		[JsonProperty("b")]
		public double? BidPrice { get; set; }

		[JsonProperty("k")]
		public double? AskPrice { get; set; }

		[JsonProperty("i")]
		public string SymbolId { get; set; }

		public DateTime Time
		{
			get
			{
				// A missing timestamp yields the default DateTime value rather than an exception.
				if (!timestamp.HasValue)
				{
					return default(DateTime);
				}
				return DateTimeOffset.FromUnixTimeMilliseconds(timestamp.Value).UtcDateTime;
			}
		}
	}
}
