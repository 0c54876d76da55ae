/*
 * Symbol status strings: the first group lists trading session states and the second lists
 * settlement-related ones.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceSymbolStatus
{
    public const string PRE_TRADING = "PRE_TRADING";
    public const string TRADING = "TRADING";
    public const string POST_TRADING = "POST_TRADING";
    public const string END_OF_DAY = "END_OF_DAY";
    public const string HALT = "HALT";
    public const string AUCTION_MATCH = "AUCTION_MATCH";
    public const string BREAK = "BREAK";
    public const string CLOSE = "CLOSE";

    /// <summary>
    /// PENDING_TRADING also appears among the contract statuses with the same text.
    /// </summary>
    public const string PENDING_TRADING = "PENDING_TRADING";
    public const string SETTLING = "SETTLING";
    public const string PRE_SETTLE = "PRE_SETTLE";
}
