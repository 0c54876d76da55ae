namespace TradingPlatform.BusinessLayer;

/// <summary>Whether an instrument has derivatives (options, futures) the vendor can list.</summary>
public enum AvailableDerivatives
{
    None,
    Present,
    NotPresent,
    Never = NotPresent,
    Enabled = Present,
    Options = Present,
    All = Present,
    No = NotPresent,
    /// <summary>Both kinds of derivatives may be listed for the symbol.</summary>
    Both = 3,
    /// <summary>The vendor lists the derivatives itself (044).</summary>
    Custom = 4,
    Strikes = Present,
    // names 035's QUAREVIA vendor uses
    Alone = Present,
    // the symbol lookup's names: not told by the vendor; futures present
    Unknown = None,
    Future = Present,
    // names 035's Welteno vendor uses
    Standard = Present,
    Extended = All,
}
