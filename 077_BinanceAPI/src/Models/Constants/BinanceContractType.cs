/*
 * Contract type strings that sort futures symbols into perpetual, quarterly and delivering
 * variants.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceContractType
{
    public const string PERPETUAL = "PERPETUAL";
    public const string CURRENT_QUARTER = "CURRENT_QUARTER";
    public const string NEXT_QUARTER = "NEXT_QUARTER";
    public const string CURRENT_QUARTER_DELIVERING = "CURRENT_QUARTER_DELIVERING";
    public const string NEXT_QUARTER_DELIVERING = "NEXT_QUARTER_DELIVERING";
    public const string TRADIFI_PERPETUAL = "TRADIFI_PERPETUAL";
}
