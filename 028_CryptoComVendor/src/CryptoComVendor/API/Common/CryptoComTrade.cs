/*
 * Holds one trade read from JSON with single-letter keys, including a side and a trade id. Price
 * and quantity are not nullable, so they read as 0 when their keys are absent. Time converts the
 * millisecond Unix timestamp to UTC, or to the default DateTime value when it is missing.
 */
namespace CryptoComVendor.API.Common
{
	using global::CryptoComVendor.API.Enums;
	using Newtonsoft.Json;
	using System;

	internal class CryptoComTrade
	{
		private double price;

		private double quantity;

		private CryptoComSide side;

		private string id;

		[JsonProperty("t")]
		internal long? timestamp;

		[JsonProperty("p")]
		public double Price
		{
			get
			{
				return price;
			}
			set
			{
				price = value;
			}
		}

		[JsonProperty("q")]
		public double Quantity
		{
			get
			{
				return quantity;
			}
			set
			{
				quantity = value;
			}
		}

		[JsonProperty("s")]
		public CryptoComSide Side
		{
			get
			{
				return side;
			}
			set
			{
				side = value;
			}
		}

		[JsonProperty("d")]
		public string Id
		{
			get
			{
				return id;
			}
			set
			{
				id = value;
			}
		}

		public DateTime Time
		{
			get
			{
				if (!timestamp.HasValue)
				{
					return default(DateTime);
				}
				return DateTimeOffset.FromUnixTimeMilliseconds(timestamp.Value).UtcDateTime;
			}
		}
	}
}
