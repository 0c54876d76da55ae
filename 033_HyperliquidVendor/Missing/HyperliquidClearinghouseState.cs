using HyperliquidVendor.Internal;
using Newtonsoft.Json;

namespace HyperliquidVendor;

/// <summary>
/// A user's perpetuals account (the clearinghouseState info request): margin summary, withdrawable amount and positions.
/// </summary>
internal class HyperliquidClearinghouseState
{
    [JsonProperty("marginSummary")]
    public HyperliquidAccountMarginSummary MarginSummary { get; set; }

    [JsonProperty("withdrawable")]
    public string FormattedWithdrawable { get; set; }

    public double Withdrawable => NumberParser.ParseOrDefault(FormattedWithdrawable, 0d);

    [JsonProperty("assetPositions")]
    public HyperliquidAssetPosition[] AssetPositions { get; set; }

    [JsonProperty("time")]
    public long Time { get; set; }
}

internal class HyperliquidAccountMarginSummary
{
    [JsonProperty("accountValue")]
    public string FormattedAccountValue { get; set; }

    public double AccountValue => NumberParser.ParseOrDefault(FormattedAccountValue, 0d);

    [JsonProperty("totalMarginUsed")]
    public string FormattedTotalMarginUsed { get; set; }

    public double TotalMarginUsed => NumberParser.ParseOrDefault(FormattedTotalMarginUsed, 0d);
}

internal class HyperliquidAssetPosition
{
    [JsonProperty("position")]
    public HyperliquidPerpPosition Position { get; set; }
}

/// <summary>
/// One perpetual position: signed size (szi, negative when short), entry price, unrealized PnL, liquidation price.
/// </summary>
internal class HyperliquidPerpPosition
{
    [JsonProperty("coin")]
    public string SymbolName { get; set; }

    [JsonProperty("szi")]
    public string FormattedSize { get; set; }

    public double Size => NumberParser.ParseOrDefault(FormattedSize, 0d);

    [JsonProperty("entryPx")]
    public string FormattedEntryPrice { get; set; }

    public double EntryPrice => NumberParser.ParseOrDefault(FormattedEntryPrice, 0d);

    [JsonProperty("unrealizedPnl")]
    public string FormattedUnrealizedPnl { get; set; }

    [JsonProperty("liquidationPx")]
    public string FormattedLiquidationPrice { get; set; }

    public double LiquidationPrice => NumberParser.ParseOrDefault(FormattedLiquidationPrice, double.NaN);

    [JsonProperty("leverage")]
    public HyperliquidLeverageInfo Leverage { get; set; }
}
