/*
 * Binds a 24-hour market summary from the JSON fields "id", "open", "close", "high", "low",
 * "amount", "vol" and "count", and also exposes the "id" value as a UTC DateTime.
 */
using System;

namespace HuobiGlobalFullVendor.Models
{
	class HuobiTicker
	{// Represents 24-hour market bar model.
		private long timeStamp;

		private double open24h;

		private double close;

		private double high24h;

		private double low24h;

		private double amountBaseCurrency24h;

		private double volumeQuoteCurrency24h;

		private long tradesCount24h;

		/// <summary>
		/// The JSON "id" field feeds this timestamp, which Time reads as Unix milliseconds.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("id")]
		public long TimeStamp
		{
			get
			{
				return timeStamp;
			}
			set
			{
				timeStamp = value;
			}
		}

		/// <summary>
		/// Computed again on each read; for example, a TimeStamp of 60000 gives one minute after
		/// the Unix epoch, with Kind set to Utc.
		/// </summary>
		public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(TimeStamp).UtcDateTime;

		[Newtonsoft.Json.JsonProperty("open")]
		public double Open24h
		{
			get
			{
				return open24h;
			}
			set
			{
				open24h = value;
			}
		}

		[Newtonsoft.Json.JsonProperty("close")]
		public double Close
		{
			get
			{
				return close;
			}
			set
			{
				close = value;
			}
		}

		[Newtonsoft.Json.JsonProperty("high")]
		public double High24h
		{
			get
			{
				return high24h;
			}
			set
			{
				high24h = value;
			}
		}

		[Newtonsoft.Json.JsonProperty("low")]
		public double Low24h
		{
			get
			{
				return low24h;
			}
			set
			{
				low24h = value;
			}
		}

		[Newtonsoft.Json.JsonProperty("amount")]
		public double AmountBaseCurrency24h
		{
			get
			{
				return amountBaseCurrency24h;
			}
			set
			{
				amountBaseCurrency24h = value;
			}
		}

		[Newtonsoft.Json.JsonProperty("vol")]
		public double VolumeQuoteCurrency24h
		{
			get
			{
				return volumeQuoteCurrency24h;
			}
			set
			{
				volumeQuoteCurrency24h = value;
			}
		}

		[Newtonsoft.Json.JsonProperty("count")]
		public long TradesCount24h
		{
			get
			{
				return tradesCount24h;
			}
			set
			{
				tradesCount24h = value;
			}
		}
	}
}
