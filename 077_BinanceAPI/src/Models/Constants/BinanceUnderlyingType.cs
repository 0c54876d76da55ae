/*
 * Underlying asset category strings for contracts, such as COIN, INDEX or FX.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceUnderlyingType
{
    public const string COIN = "COIN";
    public const string INDEX = "INDEX";
    public const string PREMARKET = "PREMARKET";
    public const string EQUITY = "EQUITY";
    /// <summary>
    /// Equity has separate regional variants, and each is a distinct string.
    /// </summary>
    public const string HK_EQUITY = "HK_EQUITY";
    public const string KR_EQUITY = "KR_EQUITY";
    public const string CN_EQUITY = "CN_EQUITY";
    public const string COMMODITY = "COMMODITY";
    public const string FX = "FX";
}
