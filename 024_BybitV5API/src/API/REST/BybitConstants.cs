namespace BybitV5API.API.REST;

/// <summary>
/// Fixed texts and lists of the Bybit V5 API used by the models and the vendor.
/// </summary>
public static class BybitConstants
{
    public const string SPACE = " ";

    public const string FORWARD_SLASH = "/";

    /// <summary>
    /// Underlying coins of Bybit's option chains. The instruments-info request for the option
    /// category returns one base coin per call (BTC when none is given), so each is asked for.
    /// </summary>
    public static readonly string[] BaseCoins = ["BTC", "ETH", "SOL"];
}
