#region Using directives

using System;
using System.Text.Json.Serialization;

using BybitV5API.API.REST;
using BybitV5API.Utils;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a Bybit position
/// </summary>
public class BybitPosition : IBybitTradingObject<BybitCategory, string>, IEquatable<BybitPosition>
{
	/// <summary>
	/// Declared but not referenced by the members shown; IsOpened compares with a literal 0.
	/// </summary>
	private const double NO_VALUE = 0;

	#region Properties
	/// <summary>
	/// Position idx, used to identify positions in different position modes
	/// </summary>
	[JsonPropertyName("positionIdx")]
	public BybitPositionIdx? PositionIdx { get; set; }

	/// <summary>
	/// risk limit ID
	/// </summary>
	[JsonPropertyName("riskId")]
	public int RiskId { get; set; }

	/// <summary>
	/// IM limit
	/// </summary>
	[JsonPropertyName("riskLimitValue")]
	public double? RiskLimitValue { get; set; }

	/// <summary>
	/// Symbol id
	/// </summary>
	[JsonPropertyName("symbol")]
	public string Symbol { get; set; }

	/// <summary>
	/// Position side
	/// </summary>
	[JsonPropertyName("side")]
	public BybitSide? Side { get; set; }

	/// <summary>
	/// Position size, always positive
	/// </summary>
	[JsonPropertyName("size")]
	public double? Size { get; set; }

	/// <summary>
	/// Average entry price
	/// </summary>
	[JsonPropertyName("avgPrice")]
	public double? AvgPrice { get; set; }

	/// <summary>
	/// The current entry price
	/// </summary>
	[JsonPropertyName("entryPrice")]
	public double? EntryPrice { get; set; }
	/// <summary>
	/// Entry price is preferred; the average price is used only when entry price is absent.
	/// </summary>
	public double? Price => EntryPrice ?? AvgPrice;

	/// <summary>
	/// Position value
	/// </summary>
	[JsonPropertyName("positionValue")]
	public double? PositionValue { get; set; }

	/// <summary>
	/// Regular / cross (<see cref="BybitMarginMode.RegularMargin"/> / 
	/// <see cref="BybitMarginMode.CrossMargin"/>)
	/// </summary>
	[JsonPropertyName("tradeMode")]
	public BybitMarginMode? MarginMode { get; set; }

	/// <summary>
	/// Position leverage
	/// </summary>
	[JsonPropertyName("leverage")]
	public double? Leverage { get; set; }

	/// <summary>
	/// Mark price
	/// </summary>
	[JsonPropertyName("markPrice")]
	public double? MarkPrice { get; set; }

	/// <summary>
	/// Liquidation price
	/// </summary>
	[JsonPropertyName("liqPrice")]
	public double? LiqPrice { get; set; }

	/// <summary>
	/// Bankruptcy price
	/// </summary>
	[JsonPropertyName("bustPrice")]
	public double? BustPrice { get; set; }

	/// <summary>
	/// IM. For portfolio margin mode, IM is not returned
	/// </summary>
	[JsonPropertyName("positionIM")]
	public double? PositionInitMargin { get; set; }

	/// <summary>
	/// MM. For portfolio margin mode, MM is not returned
	/// </summary>
	[JsonPropertyName("positionMM")]
	public double? PositionMaintenaceMargin { get; set; }

	/// <summary>
	/// Position status, see: <see cref="BybitPositionStatus"/>
	/// </summary>
	[JsonPropertyName("positionStatus")]
	public BybitPositionStatus? PositionStatus { get; set; }

	/// <summary>
	/// Take profit value
	/// </summary>
	[JsonPropertyName("takeProfit")]
	public double? TakeProfit { get; set; }

	/// <summary>
	/// Stop loss value
	/// </summary>
	[JsonPropertyName("stopLoss")]
	public double? StopLoss { get; set; }

	/// <summary>
	/// Trailing stop
	/// </summary>
	[JsonPropertyName("trailingStop")]
	public double? TrailingStop { get; set; }

	/// <summary>
	/// Unrealized PNL
	/// </summary>
	[JsonPropertyName("unrealisedPnl")]
	public double? UnrealisedPnl { get; set; }

	/// <summary>
	/// Timestamp in milliseconds with UTC time
	/// </summary>
	[JsonPropertyName("createdTime")]
	public Int64? CreatedTimeMs { get; set; }

	/// <summary>
	/// UTC time converted from <see cref="CreatedTimeMs"/>
	/// </summary>
	public DateTime CreatedTime => CreatedTimeMs.FromMillisecondsToUtcDateTime();

	/// <summary>
	/// Timestamp in milliseconds with UTC time
	/// </summary>
	[JsonPropertyName("updatedTime")]
	public Int64? UpdatedTimeMs { get; set; }

	/// <summary>
	/// UTC time converted from <see cref="UpdatedTimeMs"/>
	/// </summary>
	public DateTime UpdatedTime => UpdatedTimeMs.FromMillisecondsToUtcDateTime();

	/// <summary>
	/// Product type
	/// </summary>
	[JsonPropertyName("category")]
	public BybitCategory Category { get; set; }
	#endregion

	/// <summary>
	/// Built from Symbol and PositionIdx, so positions of one symbol in hedge mode get distinct
	/// ids.
	/// </summary>
	public string Id => BybitApiHelper.GeneratePositionId(Symbol, PositionIdx);
	/// <summary>
	/// A position counts as open only when both price and size are present and non-zero; a flat
	/// position reported with size 0 is closed.
	/// </summary>
	public bool IsOpened => Price != null && Price != 0 && Size != null && Size != 0;

	/// <summary>
	/// Compares identity plus the fields that show a position change; other fields such as mark
	/// price or PnL are ignored, so ticking values do not make positions unequal. Throws on a null
	/// argument. GetHashCode is not overridden.
	/// </summary>
	public bool Equals(BybitPosition other)
		=> Id == other.Id // this is equal to Symbol + PositionIdx
		&& AvgPrice == other.AvgPrice
		&& EntryPrice == other.EntryPrice
		&& Size == other.Size
		&& Side == other.Side
		&& LiqPrice == other.LiqPrice;
}
