using Newtonsoft.Json;
using KuCoinVendor.Api.Common;
using OrderSide = KuCoinVendor.Internal.SideCode;
using System;
namespace KuCoinVendor.Api.Models
{
	/// <summary>
	/// Represents all the information when an order is filled.
	/// </summary>
	internal class OrderFill
	{
		/// <summary>
		/// Gets or sets the symbol ID.
		/// </summary>
		/// <value>The symbol ID.</value>
		[JsonProperty("symbol")]
		public string SymbolId
		{
			get
			{
				return this.symbolId;
			}
			set
			{
				this.symbolId = value;
			}
		}

		private string symbolId;

		/// <summary>
		/// Gets or sets the trade identifier.
		/// </summary>
		/// <value>The trade identifier.</value>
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

		private string tradeId;

		/// <summary>
		/// Gets or sets the taker order identifier.
		/// </summary>
		/// <value>The taker order identifier.</value>
		[JsonProperty("takerOrderId")]
		public string TakerOrderId
		{
			get
			{
				return this.takerOrderId;
			}
			set
			{
				this.takerOrderId = value;
			}
		}

		private string takerOrderId;

		/// <summary>
		/// Gets or sets the maker order identifier.
		/// </summary>
		/// <value>The maker order identifier.</value>
		[JsonProperty("makerOrderId")]
		public string MakerOrderId
		{
			get
			{
				return this.makerOrderId;
			}
			set
			{
				this.makerOrderId = value;
			}
		}

		private string makerOrderId;

		/// <summary>
		/// Gets or sets the side.
		/// </summary>
		/// <value>The side.</value>
		[JsonProperty("side")]
		public OrderSide? Side
		{
			get
			{
				return this.side;
			}
			set
			{
				this.side = value;
			}
		}

		/// <summary>
		/// Nullable so a payload without a side leaves it null instead of the enum's first value.
		/// </summary>
		private OrderSide? side;

		/// <summary>
		/// Gets or sets the filled price.
		/// </summary>
		/// <value>The price.</value>
		[JsonProperty("price")]
		public double? Price
		{
			get
			{
				return this.price;
			}
			set
			{
				this.price = value;
			}
		}

		/// <summary>
		/// Price and size are doubles, so very precise decimal amounts may be rounded on parse.
		/// </summary>
		private double? price;

		/// <summary>
		/// Gets or sets the size.
		/// </summary>
		/// <value>The size.</value>
		[JsonProperty("size")]
		public double? Size
		{
			get
			{
				return this.size;
			}
			set
			{
				this.size = value;
			}
		}

		private double? size;

		/// <summary>
		/// Gets the time.
		/// </summary>
		/// <value>The time.</value>
		public DateTime Time
		{
			get
			{
				// The time field takes priority; ts is used only when time is absent.
				long? fillTime = this.time;
				if (fillTime != null)
				{
					// Both fields go through the same helper, so they are assumed to share one
					// unit.
					return UnixTimeHelper.ToDateTime(fillTime.GetValueOrDefault());
				}
				long? timestamp = this.ts;
				if (timestamp == null)
				{
					// With neither field present the result is default(DateTime), not the Unix
					// epoch.
					return default(DateTime);
				}
				return UnixTimeHelper.ToDateTime(timestamp.GetValueOrDefault());
			}
		}

		[JsonProperty("time")]
		internal long? time;

		[JsonProperty("ts")]
		internal long? ts;
	}
}
