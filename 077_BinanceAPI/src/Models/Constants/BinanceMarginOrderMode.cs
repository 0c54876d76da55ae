/*
 * Margin order side-effect values whose constant names differ from the sent strings; for example,
 * BORROW sends MARGIN_BUY.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceMarginOrderMode
{
    public const string NORMAL = "NO_SIDE_EFFECT";
    public const string BORROW = "MARGIN_BUY";
    public const string REPAY = "AUTO_REPAY";
}
