namespace TradingPlatform.BusinessLayer;

/// <summary>How a vendor serves the user's trade history.</summary>
public class TradesHistoryMetadata
{
    /// <summary>Loaded trades may be kept in the local storage.</summary>
    public bool AllowLocalStorage { get; set; }

    /// <summary>Trades of one symbol can be loaded alone.</summary>
    public bool AllowSingleSymbolLoading { get; set; }

    /// <summary>Trades are loaded from the start of the current trading day.</summary>
    public bool LoadTradesFromCurrentTradingDate { get; set; }

    /// <summary>Whether trades kept locally may be loaded again from the server.</summary>
    public bool AllowReloadFromServer { get; set; }
}
