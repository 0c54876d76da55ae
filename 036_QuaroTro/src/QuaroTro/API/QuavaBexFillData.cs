/*
 * Maps one trade fill from a JSON payload and exposes its time as a UTC DateTime through
 * IQuavaBexTimedResponse, so fills can be handled alongside other timed responses.
 */
using System;
using System.Text.Json.Serialization;
using QuaroTro.API;

#nullable disable

namespace QuaroTro.API
{
	internal class QuavaBexFillData : IQuavaBexTimedResponse
	{
		[JsonPropertyName("trade_id")]
		public string Id { get; set; }

		[JsonPropertyName("order_id")]
		public string OrderId { get; set; }

		[JsonPropertyName("market_id")]
		public string SymbolId { get; set; }

		[JsonPropertyName("client_order_id")]
		public string ClientOrderId { get; set; }

		[JsonPropertyName("profile_id")]
		public long? AccountId { get; set; }

		[JsonPropertyName("price")]
		public double? Price { get; set; }

		[JsonPropertyName("size")]
		public double? Size { get; set; }

		[JsonPropertyName("side")]
		public QuavaBexSide? Side { get; set; }

		[JsonPropertyName("fee")]
		public double? Fee { get; set; }

		[JsonPropertyName("is_maker")]
		public bool IsMaker { get; set; }

		[JsonPropertyName("timestamp")]
		public long? TimestampNs;

		/// <summary>
		/// The raw value is divided by 1000 and read as milliseconds, so 1,500,000 becomes 1,500
		/// ms, which is 1.5 s after the epoch. A missing value gives default(DateTime).
		/// </summary>
		public DateTime Timestamp => TimestampNs.HasValue
			? DateTimeOffset.FromUnixTimeMilliseconds(TimestampNs.Value / 1000).UtcDateTime
			: default;

		public QuavaBexOrderType? OrderType { get; set; }
		/// <summary>
		/// Explicit implementation so the interface view returns the converted Timestamp instead of
		/// the raw number.
		/// </summary>
		DateTime IQuavaBexTimedResponse.Time => Timestamp;
	}
}
