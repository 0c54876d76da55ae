/*
 * Deserialized trade execution from the camelCase order channel, mapping tradePrice and
 * tradeVolume onto the Price and Size names shared with the match result. The raw tradeTime long
 * is kept on a public field and converted through 낰.HuobiConverter.낿 each time TradeTime is read.
 * Fee holds transactFee, while the fee-deduction fields and FeeCurrency stay plain strings.
 */
using System;
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;

// ReSharper disable All

namespace 낣
{
	/// <summary>
	/// Trade execution from the order channel; it shares the IHuobiTradeInfo shape with the match result so both
	/// can be handled alike.
	/// </summary>
	internal class HuobiGlobalTradeUpdate : HuobiOrderEventBase, IHuobiTradeInfo
	{
		[JsonProperty("tradeTime")]
		public long? tradeTimestamp;

		private HoubiGlobalSide? side;

		private string clientOrderId;

		private string accountId;

		private string feeDeduct;

		private string feeDeductType;

		private string feeCurrency;

		[JsonProperty("orderSide")]
		public HoubiGlobalSide? Side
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

		[JsonProperty("clientOrderId")]
		public string ClientOrderId
		{
			get
			{
				return clientOrderId;
			}
			set
			{
				clientOrderId = value;
			}
		}

		[JsonProperty("accountId")]
		public string AccountId
		{
			get
			{
				return accountId;
			}
			set
			{
				accountId = value;
			}
		}

		[JsonProperty("feeDeduct")]
		public string FeeDeduct
		{
			get
			{
				return feeDeduct;
			}
			set
			{
				feeDeduct = value;
			}
		}

		[JsonProperty("feeDeductType")]
		public string FeeDeductType
		{
			get
			{
				return feeDeductType;
			}
			set
			{
				feeDeductType = value;
			}
		}

		[JsonProperty("feeCurrency")]
		public string FeeCurrency
		{
			get
			{
				return feeCurrency;
			}
			set
			{
				feeCurrency = value;
			}
		}

		[JsonProperty("symbol")]
		public string Symbol { get; set; }

		/// <summary>
		/// OrderId and TradeId are non-nullable longs, so missing values read as 0; the order
		/// update keeps orderId as a string instead.
		/// </summary>
		[JsonProperty("orderId")]
		public long OrderId { get; set; }

		[JsonProperty("tradePrice")]
		public double? Price { get; set; }

		[JsonProperty("tradeVolume")]
		public double? Size { get; set; }

		[JsonProperty("tradeId")]
		public long TradeId { get; set; }

		/// <summary>
		/// Fee is non-nullable, so an absent transactFee reads as 0 rather than null.
		/// </summary>
		[JsonProperty("transactFee")]
		public double Fee { get; set; }

		public DateTime? TradeTime
		{
			get
			{
				return 낰.HuobiConverter.낿(tradeTimestamp);
			}
		}
	}
}
