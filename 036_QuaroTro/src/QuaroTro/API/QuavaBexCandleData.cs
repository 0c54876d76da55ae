/*
 * Holds one OHLCV candle read from JSON, whose time value counts seconds since the Unix epoch.
 */
using System;
using System.Text.Json.Serialization;

#nullable disable

namespace QuaroTro.API
{
	internal class QuavaBexCandleData
	{
		[JsonPropertyName("time")]
		public long Timestamp;

		[JsonPropertyName("open")]
		public double Open { get; set; }

		[JsonPropertyName("high")]
		public double High { get; set; }

		[JsonPropertyName("low")]
		public double Low { get; set; }

		[JsonPropertyName("close")]
		public double Close { get; set; }

		[JsonPropertyName("volume")]
		public double Volume { get; set; }

		/// <summary>
		/// The conversion runs on every read. Timestamp 0 yields the Unix epoch in UTC, and 60
		/// yields one minute after it.
		/// </summary>
		public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(Timestamp).UtcDateTime;
	}
}
