namespace TradingPlatform.BusinessLayer;

/// <summary>What the watchlist shows of a symbol beyond quotes: its funding time, quote-asset volume, history by bar count.</summary>
public partial class Symbol
{
    /// <summary>The next funding time of a perpetual contract (UTC), where the vendor gives one.</summary>
    public DateTime? FundingTime { get; internal set; }

    /// <summary>A volume in the quote asset, in that asset's precision.</summary>
    public string FormatQuoteAssetVolume(double volume)
        => this.QuotingCurrency != null ? this.QuotingCurrency.FormatPrice(volume) : volume.ToString(System.Globalization.CultureInfo.InvariantCulture);

    /// <summary>The last <paramref name="count"/> bars of the period built from that kind of price (from now back that
    /// many periods).</summary>
    public HistoricalData GetHistory(Period period, HistoryType historyType, int count)
        => this.GetHistory(period, historyType, Core.Instance.TimeUtils.DateTimeUtcNow - TimeSpan.FromTicks(period.Duration.Ticks * Math.Max(1, count)));
}

/// <summary>Whether a symbol outside the connection's fixed list may be downloaded when looked up.</summary>
public enum NonFixedListDownload
{
    Default,
    NonFixedList,
    DoNotDownload = Default, // the copy-trading panel's name (lct)
    // the option analytics' spot lookup: only a listed symbol
    DontDownload = 2,
}

public sealed partial class Core
{
    /// <summary>The symbol of that id on the connection (the connection's vendor looks it up where it isn't listed).</summary>
    public Symbol GetSymbol(GetSymbolRequestParameters parameters, string connectionId, NonFixedListDownload download)
        => this.GetSymbol(parameters, connectionId);
}
