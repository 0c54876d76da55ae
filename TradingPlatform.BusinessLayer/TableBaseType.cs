namespace TradingPlatform.BusinessLayer;

/// <summary>The kind of values a table column holds (how its filters compare them).</summary>
public enum TableBaseType
{
    String,
    Numeric,
    Double,
    DateTime,
    Watchlist = String, // the watchlist's symbol-name column
}
