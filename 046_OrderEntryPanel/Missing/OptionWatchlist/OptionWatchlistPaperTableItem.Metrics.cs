using System;
using OptionAnalyticsPanel.Business;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.OptionWatchlist;

/// <summary>
/// The values of the metric columns appended to the watchlist's column list (52–62), from what the row already holds:
/// its Greeks (position-weighted, from the processor's price model), the underlier's price (its spot symbol's last,
/// else its mid) and the watchlist's fills of this leg (AdditionalInfo), marked as the Aggregated P/L column marks
/// them (long at bid, short at ask).
/// </summary>
internal partial class OptionWatchlistPaperTableItem
{
    private (object value, string formatted) GetMetricCellValue(int columnIndex)
    {
        var symbol = CurrentSymbol;
        if (symbol == null)
            return (null, null);
        double lot = symbol.LotSize;
        double spot = SpotPrice;
        double value;
        switch (columnIndex)
        {
            case OptionWatchlistColumnDefinition.DOLLAR_DELTA_COLUMN_ID:
                value = Delta * spot * lot;
                break;
            case OptionWatchlistColumnDefinition.DOLLAR_GAMMA_COLUMN_ID:
                value = Gamma * spot * lot;
                break;
            case OptionWatchlistColumnDefinition.DOLLAR_GAMMA_1PCT_COLUMN_ID:
                value = Gamma * spot * spot * 0.01 * lot;
                break;
            case OptionWatchlistColumnDefinition.PNL_REALIZED_COLUMN_ID:
                value = RealizedPnl(lot);
                break;
            case OptionWatchlistColumnDefinition.PNL_UNREALIZED_COLUMN_ID:
                value = UnrealizedPnl(symbol, lot);
                break;
            case OptionWatchlistColumnDefinition.PNL_INTERVAL_PCT_COLUMN_ID:
                value = IntervalPnlPct(symbol);
                break;
            case OptionWatchlistColumnDefinition.BREAK_EVEN_POINTS_COLUMN_ID:
                value = BreakEven(symbol) - spot;
                break;
            case OptionWatchlistColumnDefinition.BREAK_EVEN_POINTS_PCT_COLUMN_ID:
                value = (BreakEven(symbol) - spot) / spot * 100;
                break;
            case OptionWatchlistColumnDefinition.COST_COLUMN_ID:
                value = AdditionalInfo == null ? double.NaN : AdditionalInfo.OpenPrice * AdditionalInfo.OpenQuantity * lot;
                break;
            case OptionWatchlistColumnDefinition.RESIDUAL_INTRINSIC_VALUE_COLUMN_ID:
                value = symbol.SymbolType != SymbolType.Options ? double.NaN
                    : Math.Max(symbol.OptionType == OptionType.Put ? symbol.StrikePrice - spot : spot - symbol.StrikePrice, 0);
                break;
            case OptionWatchlistColumnDefinition.MARKET_VALUE_COLUMN_ID:
                value = AdditionalInfo == null ? double.NaN
                    : AdditionalInfo.OpenQuantity == 0 ? 0 : (AdditionalInfo.OpenQuantity > 0 ? symbol.Bid : symbol.Ask) * AdditionalInfo.OpenQuantity * lot;
                break;
            default:
                return (null, null);
        }
        if (double.IsNaN(value) || double.IsInfinity(value))
            return (double.NaN, string.Empty);
        string formatted = columnIndex switch
        {
            OptionWatchlistColumnDefinition.BREAK_EVEN_POINTS_COLUMN_ID or OptionWatchlistColumnDefinition.RESIDUAL_INTRINSIC_VALUE_COLUMN_ID => symbol.FormatPrice(value),
            OptionWatchlistColumnDefinition.BREAK_EVEN_POINTS_PCT_COLUMN_ID or OptionWatchlistColumnDefinition.PNL_INTERVAL_PCT_COLUMN_ID => value.ToString("N2") + "%",
            OptionWatchlistColumnDefinition.DOLLAR_DELTA_COLUMN_ID or OptionWatchlistColumnDefinition.DOLLAR_GAMMA_COLUMN_ID or OptionWatchlistColumnDefinition.DOLLAR_GAMMA_1PCT_COLUMN_ID => value.ToString("N2"),
            _ => symbol.QuotingCurrency?.FormatPriceWithCurrency(value, true) ?? value.ToString("N2"),
        };
        return (value, formatted);
    }

    /// <summary>The underlier's price: its last, else its mid; NaN without a spot symbol.</summary>
    private double SpotPrice
    {
        get
        {
            if (customSpotSymbol == null)
                return double.NaN;
            double last = customSpotSymbol.Last;
            return double.IsNaN(last) || last == 0 ? (customSpotSymbol.Bid + customSpotSymbol.Ask) / 2 : last;
        }
    }

    /// <summary>The closed quantity's P/L: average sell less average buy price over the quantity both sides share.</summary>
    private double RealizedPnl(double lot)
    {
        if (AdditionalInfo == null)
            return double.NaN;
        double closed = Math.Min(AdditionalInfo.TotalBuyQuantity, AdditionalInfo.TotalSellQuantity);
        return closed == 0 ? 0 : (AdditionalInfo.SellAveragePrice - AdditionalInfo.BuyAveragePrice) * closed * lot;
    }

    /// <summary>The open quantity's P/L: long marked at bid against the average buy, short at ask against the average sell.</summary>
    private double UnrealizedPnl(Symbol symbol, double lot)
    {
        if (AdditionalInfo == null)
            return double.NaN;
        double net = AdditionalInfo.TotalNetQuantity;
        if (net > 0)
            return (symbol.Bid - AdditionalInfo.BuyAveragePrice) * net * lot;
        if (net < 0)
            return (AdditionalInfo.SellAveragePrice - symbol.Ask) * -net * lot;
        return 0;
    }

    /// <summary>The open quantity's P/L over the day's interval in percent of the previous close: long marked at bid,
    /// short at ask, as the unrealized P/L.</summary>
    private double IntervalPnlPct(Symbol symbol)
    {
        if (AdditionalInfo == null)
            return double.NaN;
        double net = AdditionalInfo.TotalNetQuantity;
        if (net > 0)
            return (symbol.Bid - symbol.PrevClose) / symbol.PrevClose * 100;
        if (net < 0)
            return (symbol.PrevClose - symbol.Ask) / symbol.PrevClose * 100;
        return 0;
    }

    /// <summary>An option leg's break-even price at expiration: the strike plus (call) or less (put) the premium, the
    /// fills' open price or else the leg's own price; NaN for other symbols.</summary>
    private double BreakEven(Symbol symbol)
    {
        if (symbol.SymbolType != SymbolType.Options)
            return double.NaN;
        double premium = AdditionalInfo != null && AdditionalInfo.OpenQuantity != 0 ? AdditionalInfo.OpenPrice : Request.Price;
        return symbol.OptionType == OptionType.Put ? symbol.StrikePrice - premium : symbol.StrikePrice + premium;
    }
}
