/*
 * Algo order type strings; CONDITIONAL is the only value.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceAlgoType
{
    public const string CONDITIONAL = "CONDITIONAL";
}
