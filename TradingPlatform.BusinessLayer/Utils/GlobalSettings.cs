namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>Program-wide display switches the host's general settings hold.</summary>
public static class GlobalSettings
{
    /// <summary>Whether crypto prices are shown abbreviated.</summary>
    public static bool AbbreviateCryptoPrices { get; set; }
}
