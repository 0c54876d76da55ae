namespace HyperliquidVendor.Models;

using System;
using Newtonsoft.Json;
using global::HyperliquidVendor.API.Websocket.Models;

/// <summary>
/// Information about a fill of an order on Hyperliquid.
/// </summary>
internal class HyperliquidUserFill
{
	/// <summary>
	/// The symbol name of this instance.
	/// </summary>
	[JsonProperty("coin")]
	public string SymbolName { get; set; }
	
	/// <summary>
	/// The fill price as a string with edge rounding correctly applied.
	/// </summary>
	[JsonProperty("px")]
	public string FormattedPrice { get; set; }
	
	/// <summary>
	/// The fill price.
	/// </summary>
	public double Price => NumberParser.ParseOrDefault(FormattedPrice, 0d);
	
	/// <summary>
	/// The fill size as a string with edge rounding correctly applied.
	/// </summary>
	[JsonProperty("sz")]
	public string FormattedSize { get; set; }
	
	/// <summary>
	/// The fill size.
	/// </summary>
	public double Size => NumberParser.ParseOrDefault(FormattedSize, 0d);
	
	/// <summary>
	/// The side of the fill.
	/// </summary>
	[JsonProperty("side")]
	public string Side { get; set; }

	/// <summary>
	/// The millisecond timestamp for the fill.
	/// </summary>
	[JsonProperty("time")]
	public long Timespan { get; set; }
	
	/// <summary>
	/// The fill time in UTC.
	/// </summary>
	public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(Timespan).UtcDateTime;
	
	/// <summary>
	/// The position the order found at time of submission in units of the asset. This means negative if Short and positive if long.
	/// </summary>
	[JsonProperty("startPosition")]
	public string StartPosition { get; set; }
	
	/// <summary>
	/// Raw direction text as sent, kept unparsed.
	/// </summary>
	[JsonProperty("dir")]
	public string Dir { get; set; }
	
	/// <summary>
	/// Formatted closed PNL. Non-empty if use is closing a pre-existing position.
	/// </summary>
	[JsonProperty("closedPnl")]
	public string FormattedClosedPnl { get; set; }
	
	/// <summary>
	/// The closed PNL value. Non-empty if use is closing a pre-existing position.
	/// </summary>
	public double? ClosedPnl => NumberParser.ParseOrDefault(FormattedClosedPnl, default(double?));
	
	/// <summary>
	/// The fill hash.
	/// </summary>
	[JsonProperty("hash")]
	public string Hash { get; set; }

	/// <summary>
	/// The order ID of the order that triggered this fill. 
	/// </summary>
	[JsonProperty("oid")]
	public long OrderId { get; set; }
	
	/// <summary>
	/// Indicator for whether this fill was taking liquidity (crossing the spread). Aggressing order.
	/// </summary>
	[JsonProperty("crossed")]
	public bool Crossed { get; set; }
	
	/// <summary>
	/// The formatted fee paid for this fill.
	/// </summary>
	[JsonProperty("fee")]
	public string FormattedFee { get; set; }
	
	/// <summary>
	/// The fee paid for this fill.
	/// </summary>
	public double Fee => NumberParser.ParseOrDefault(FormattedFee, 0d);
	
	/// <summary>
	/// The trade ID.
	/// </summary>
	[JsonProperty("tid")]
	public long Id { get; set; }

	/// <summary>
	/// liquidation.
	/// </summary>
	[JsonProperty("liquidation")]
	public HyperliquidUserFillLiquidation Liquidation { get; set; }

	/// <summary>
	/// Fee token.
	/// </summary>
	[JsonProperty("feeToken")]
	public string FeeToken { get; set; }

	/// <summary>
	/// Builder Fee.
	/// </summary>
	[JsonProperty("builderFee")]
	public string BuilderFee { get; set; }
}
