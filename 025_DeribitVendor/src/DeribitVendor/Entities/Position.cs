/*
 * Holds one open position's figures as read from JSON, each property matched to a snake_case key.
 * Several values come in pairs, one in the native unit and one with a _usd suffix. Only
 * EstimatedLiquidationPrice is nullable; a JSON null for any other decimal makes Json.NET fail the
 * deserialization rather than store zero.
 */
namespace DeribitVendor.Entities
{
	internal class Position
	{
		[Newtonsoft.Json.JsonProperty("average_price")]
		public decimal AveragePrice { get; set; }

		[Newtonsoft.Json.JsonProperty("average_price_usd")]
		public decimal AveragePriceInUSD { get; set; }

		[Newtonsoft.Json.JsonProperty("delta")]
		public decimal Delta { get; set; }

		[Newtonsoft.Json.JsonProperty("direction")]
		public TradeDirection Direction { get; set; }

		/// <summary>
		/// Nullable, so a JSON null is kept as null instead of breaking deserialization.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("estimated_liquidation_price")]
		public decimal? EstimatedLiquidationPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("floating_profit_loss")]
		public decimal FloatingProfitLoss { get; set; }

		[Newtonsoft.Json.JsonProperty("floating_profit_loss_usd")]
		public decimal FloatingProfitLossInUSD { get; set; }

		[Newtonsoft.Json.JsonProperty("index_price")]
		public decimal IndexPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("initial_margin")]
		public decimal InitialMargin { get; set; }

		/// <summary>
		/// Read from the same "instrument_name" key as Instrument.Name, so match positions to
		/// instruments by Name, not by Id, which may carry the synthetic prefix.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("instrument_name")]
		public string InstrumentName { get; set; }

		/// <summary>
		/// Kept as a plain string, unlike Instrument.Kind, so any text is accepted and comparisons
		/// must be done on strings.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("kind")]
		public string Kind { get; set; }

		[Newtonsoft.Json.JsonProperty("leverage")]
		public decimal Leverage { get; set; }

		[Newtonsoft.Json.JsonProperty("maintenance_margin")]
		public decimal MaintenanceMargin { get; set; }

		[Newtonsoft.Json.JsonProperty("mark_price")]
		public decimal MarkPrice { get; set; }

		[Newtonsoft.Json.JsonProperty("open_orders_margin")]
		public decimal OpenOrdersMargin { get; set; }

		[Newtonsoft.Json.JsonProperty("realized_funding")]
		public decimal RealizedFunding { get; set; }

		[Newtonsoft.Json.JsonProperty("realized_profit_loss")]
		public decimal RealizedProfitLoss { get; set; }

		[Newtonsoft.Json.JsonProperty("settlement_price")]
		public decimal SettlementPrice { get; set; }

		/// <summary>
		/// Size and SizeCurrency are separate fields and are not derived from each other here.
		/// </summary>
		[Newtonsoft.Json.JsonProperty("size")]
		public decimal Size { get; set; }

		[Newtonsoft.Json.JsonProperty("size_currency")]
		public decimal SizeCurrency { get; set; }

		[Newtonsoft.Json.JsonProperty("total_profit_loss")]
		public decimal TotalProfitLoss { get; set; }
	}
}
