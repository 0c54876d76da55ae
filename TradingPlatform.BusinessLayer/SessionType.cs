namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of a trading session.</summary>
public enum SessionType
{
    Main,
    PreMarket,
    PostMarket,
    Other,
    /// <summary>The exchange's clearing (settlement) period.</summary>
    Clearing,
    /// <summary>The whole trading session (the vendors' name of Main).</summary>
    FullSession = Main,
    Day = Main,
    Regular = Main,
    // names 035's QUAREVIA vendor uses
    RegularMarket = Main,
    AfterMarket = PostMarket,
    // 046's sessions manager: a new session is an exchange (main) session
    Exchange = Main,
}
