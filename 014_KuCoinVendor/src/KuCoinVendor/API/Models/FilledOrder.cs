using KuCoinVendor.Api.Common;
using OrderType = KuCoinVendor.Internal.OrderKind;
using OrderChangeType = KuCoinVendor.Internal.OrderEventType;
using System;
using Newtonsoft.Json;
namespace KuCoinVendor.Api.Models
{
	/// <summary>
	/// Represents a filled order.
	/// </summary>
	internal class FilledOrder : OrderBase
	{
		/// <summary>
		/// Gets the order id.
		/// </summary>
		/// <value>The order id.</value>
		internal override string OrderId
		{
			get
			{
				return this.orderId;
			}
		}

		/// <summary>
		/// Order type, such as limit, market...
		/// </summary>
		/// <value>The order type.</value>
		internal override OrderType OrderType
		{
			get
			{
				return this.orderType;
			}
		}

		/// <summary>
		/// Gets or sets the type.
		/// </summary>
		/// <value>The type.</value>
		[JsonProperty("type")]
		public OrderChangeType Type
		{
			get
			{
				return this.changeType;
			}
			set
			{
				this.changeType = value;
			}
		}

		/// <summary>
		/// Deserialized straight into the field; the OrderId override has no setter.
		/// </summary>
		[JsonProperty("orderId")]
		internal string orderId;

		[JsonProperty("orderType")]
		internal OrderType orderType;

		private OrderChangeType changeType;

		/// <summary>
		/// Gets the date at which the order was created.
		/// </summary>
		/// <value>The created at.</value>
		public DateTime CreatedAt
		{
			get
			{
				// A missing orderTime gives default(DateTime) rather than the Unix epoch, so
				// callers can test for it against default.
				long? createdTime = this.orderTime;
				if (createdTime == null)
				{
					return default(DateTime);
				}
				// orderTime is read as Unix milliseconds; for example 1000 becomes one second past
				// 1970-01-01 UTC.
				return DateTimeOffset.FromUnixTimeMilliseconds(createdTime.GetValueOrDefault()).UtcDateTime;
			}
		}

		/// <summary>
		/// Gets or sets The actual transaction amount during the settlement of partial filled transactions.
		/// </summary>
		/// <value>The size of the filled.</value>
		[JsonProperty("filledSize")]
		public double? FilledSize
		{
			get
			{
				return this.filledSize;
			}
			set
			{
				this.filledSize = value;
			}
		}

		/// <summary>
		/// Gets or sets The remaining transaction amount (FilledSize = Size - RemainSize).
		/// </summary>
		/// <value>The size of the remain.</value>
		[JsonProperty("remainSize")]
		public double? RemainSize
		{
			get
			{
				return this.remainSize;
			}
			set
			{
				this.remainSize = value;
			}
		}

		/// <summary>
		/// Gets or sets the order status: "done" or "match".
		/// </summary>
		/// <value>The status.</value>
		[JsonProperty("status")]
		public string Status
		{
			get
			{
				return this.status;
			}
			set
			{
				this.status = value;
			}
		}

		/// <summary>
		/// Gets the time.
		/// </summary>
		/// <value>The time.</value>
		public DateTime Time
		{
			get
			{
				long? timestamp = this.ts;
				if (timestamp == null)
				{
					return default(DateTime);
				}
				// ts goes through UnixTimeHelper rather than FromUnixTimeMilliseconds, so its unit
				// is whatever that helper expects, not necessarily the same as orderTime.
				return UnixTimeHelper.ToDateTime(timestamp.GetValueOrDefault());
			}
		}

		[JsonProperty("orderTime")]
		internal long? orderTime;

		private double? filledSize;

		private double? remainSize;

		private string status;

		[JsonProperty("ts")]
		internal long? ts;

		/// <summary>
		/// Gets or sets the liquidity.
		/// </summary>
		/// <value>The liquidity.</value>
		[JsonProperty("liquidity")]
		public string Liquidity
		{
			get
			{
				return this.liquidity;
			}
			set
			{
				this.liquidity = value;
			}
		}

		/// <summary>
		/// Gets or sets the size of the match.
		/// </summary>
		/// <value>The size of the match.</value>
		[JsonProperty("matchSize")]
		public double? MatchSize
		{
			get
			{
				return this.matchSize;
			}
			set
			{
				this.matchSize = value;
			}
		}

		/// <summary>
		/// Gets or sets the price of the match.
		/// </summary>
		/// <value>The price of the match.</value>
		[JsonProperty("matchPrice")]
		public double? MatchPrice
		{
			get
			{
				return this.matchPrice;
			}
			set
			{
				this.matchPrice = value;
			}
		}

		/// <summary>
		/// Gets or sets the id of the trade.
		/// </summary>
		/// <value>The identifier of the trade.</value>
		[JsonProperty("tradeId")]
		public string TradeId
		{
			get
			{
				return this.tradeId;
			}
			set
			{
				this.tradeId = value;
			}
		}

		private string liquidity;

		private double? matchSize;

		private double? matchPrice;

		private string tradeId;

		/// <summary>
		/// Gets a value indicating whether this instance is stop order.
		/// </summary>
		/// <value><c>true</c> if this instance is stop order; otherwise, <c>false</c>.</value>
		internal override bool IsStopOrder
		{
			get
			{
				// A fill update is never treated as a stop order, whatever the payload holds.
				return false;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this instance is partial filled.
		/// </summary>
		/// <value><c>true</c> if this instance is partial filled; otherwise, <c>false</c>.</value>
		internal bool IsPartialFilled
		{
			get
			{
				double? remaining = this.RemainSize;
				double zero = 0.0;
				// True unless RemainSize is present and exactly zero; a missing RemainSize counts
				// as partially filled, and any tiny floating remainder also counts.
				return !((remaining.GetValueOrDefault() == zero) & (remaining != null));
			}
		}
	}
}
