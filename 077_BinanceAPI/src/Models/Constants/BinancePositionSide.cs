/*
 * Position side strings BOTH, LONG and SHORT for order and position records.
 */
namespace BinanceAPI.Models.Constants;

public static class BinancePositionSide
{
    public const string BOTH = "BOTH";
    public const string LONG = "LONG";
    public const string SHORT = "SHORT";
}
