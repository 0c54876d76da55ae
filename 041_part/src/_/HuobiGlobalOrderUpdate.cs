/*
 * Deserialized order-channel update in camelCase field style, mapping order state, prices,
 * amounts, side, ids and error details onto properties. Timestamps stay as raw nullable longs on
 * public fields, and the TradeTime, CreateTime and LastActTime getters pass them through
 * 낰.HuobiConverter.낿 on every read, so nothing is cached. Unlike the trade update it does not
 * implement IHuobiTradeInfo, and its Size is orderSize rather than a traded volume.
 */
using System;
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;

// ReSharper disable All

namespace 낣
{
	internal class HuobiGlobalOrderUpdate : HuobiOrderEventBase
	{
		/// <summary>
		/// Newtonsoft fills these public fields directly by their JSON names, and only the DateTime
		/// getters below read them.
		/// </summary>
		[JsonProperty("tradeTime")]
		public long? tradeTimestamp;

		[JsonProperty("orderCreateTime")]
		public long? orderCreateTimestamp;

		[JsonProperty("lastActTime")]
		public long? lastActTimestamp;

		private double? tradeVolume;

		private double? remainAmt;

		private HoubiGlobalSide? side;

		private string clientOrderId;

		private string symbol;

		private int? errorCode;

		private string errorMessage;

		private HuobiSpotOrderState status;

		private double price;

		private double? tradePrice;

		private string id;

		private double? execAmt;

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

		[JsonProperty("symbol")]
		public string Symbol
		{
			get
			{
				return symbol;
			}
			set
			{
				symbol = value;
			}
		}

		[JsonProperty("errCode")]
		public int? ErrorCode
		{
			get
			{
				return errorCode;
			}
			set
			{
				errorCode = value;
			}
		}

		[JsonProperty("errMessage")]
		public string ErrorMessage
		{
			get
			{
				return errorMessage;
			}
			set
			{
				errorMessage = value;
			}
		}

		/// <summary>
		/// Status is a non-nullable enum, so an update without orderStatus leaves it at the enum's
		/// default value.
		/// </summary>
		[JsonProperty("orderStatus")]
		public HuobiSpotOrderState Status
		{
			get
			{
				return status;
			}
			set
			{
				status = value;
			}
		}

		[JsonProperty("orderSize")]
		public double? Size { get; set; }

		[JsonProperty("orderValue")]
		public double? OrderValue { get; set; }

		[JsonProperty("accountId")]
		public string AccountId { get; set; }

		[JsonProperty("tradeVolume")]
		public double? TradeVolume
		{
			get
			{
				return tradeVolume;
			}
			set
			{
				tradeVolume = value;
			}
		}

		/// <summary>
		/// Price is non-nullable, so a missing orderPrice reads as 0, whereas a missing tradePrice
		/// leaves TradePrice null.
		/// </summary>
		[JsonProperty("orderPrice")]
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

		[JsonProperty("tradePrice")]
		public double? TradePrice
		{
			get
			{
				return tradePrice;
			}
			set
			{
				tradePrice = value;
			}
		}

		/// <summary>
		/// orderId is kept as a string here, while the trade update deserializes the same key into
		/// a long.
		/// </summary>
		[JsonProperty("orderId")]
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

		[JsonProperty("remainAmt")]
		public double? RemainAmt
		{
			get
			{
				return remainAmt;
			}
			set
			{
				remainAmt = value;
			}
		}

		[JsonProperty("execAmt")]
		public double? ExecAmt
		{
			get
			{
				return execAmt;
			}
			set
			{
				execAmt = value;
			}
		}

		public DateTime? TradeTime
		{
			get
			{
				return 낰.HuobiConverter.낿(tradeTimestamp);
			}
		}

		public DateTime? CreateTime
		{
			get
			{
				return 낰.HuobiConverter.낿(orderCreateTimestamp);
			}
		}

		public DateTime? LastActTime
		{
			get
			{
				return 낰.HuobiConverter.낿(lastActTimestamp);
			}
		}
	}
}
