/*
 * Margin type strings in lowercase, so matching against uppercase text fails unless case is
 * ignored.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceMarginType
{
    public const string CROSSED = "crossed";
    public const string ISOLATED = "isolated";
}
