/*
 * Maps one entry of a user-trades JSON list onto an ICryptoComTrade through Newtonsoft.Json
 * attributes. The create_time value lands in an internal field that the attribute lets Newtonsoft
 * fill, and CreationTimeUTC converts it on every read. IsMarginTrade lets subclasses mark margin
 * trades.
 */
using System;
using CryptoComVendor.API.Enums;
using Newtonsoft.Json;

namespace 냶
{
	internal class UserTrade : ICryptoComTrade
	{
		/// <summary>
		/// "create_time": 1588808264150
		/// </summary>
		[JsonProperty("create_time")]
		internal long createTime;

		/// <summary>
		/// BUY / SELL
		/// </summary>
		[JsonProperty("side")]
		public CryptoComSide Side
		{
			get { return side; }
			set { side = value; }
		}

		/// <summary>
		/// BTCUSD_PERP
		/// </summary>
		[JsonProperty("instrument_name")]
		public string SymbolId
		{
			get { return symbolId; }
			set { symbolId = value; }
		}

		[JsonProperty("fee")]
		public double Fee
		{
			get { return fee; }
			set { fee = value; }
		}

		/// <summary>
		/// e.g BTC for BTCUSD
		/// </summary>
		[JsonProperty("fee_currency")]
		public string FeeCurrency
		{
			get { return feeCurrency; }
			set { feeCurrency = value; }
		}

		/// <summary>
		/// Unique trade identifier
		/// </summary>
		[JsonProperty("trade_id")] 
		public string Id
		{
			get { return id; }
			set { id = value; }
		}

		/// <summary>
		/// decimal
		/// </summary>
		[JsonProperty("traded_price")]
		public double Price
		{
			get { return price; }
			set { price = value; }
		}

		/// <summary>
		/// decimal
		/// </summary>
		[JsonProperty("traded_quantity")]
		public double Quantity
		{
			get { return quantity; }
			set { quantity = value; }
		}

		/// <summary>
		/// "order_id": "2261765"
		/// </summary>
		[JsonProperty("order_id")]
		public string OrderId
		{
			get { return orderId; }
			set { orderId = value; }
		}

		/// <summary>
		/// Treats createTime as Unix milliseconds, e.g. 1500 gives 1.5 seconds past the epoch with
		/// Kind Utc. A missing create_time leaves 0, which gives the epoch itself.
		/// </summary>
		public DateTime CreationTimeUTC
		{
			get
			{
				return DateTimeOffset.FromUnixTimeMilliseconds(createTime).UtcDateTime;
			}
		}

		/// <summary>
		/// Virtual so a subclass can report margin trades; this base and SpotUserTrade both return
		/// false.
		/// </summary>
		internal virtual bool IsMarginTrade => false;


		CryptoComSide side;
		string symbolId;
		double fee;
		string feeCurrency;
		string id;
		double price;
		double quantity;
		string orderId;
	}

}
