/*
 * Working type strings that name either the mark price or the contract price.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceOrderWorkingType
{
    public const string MARK_PRICE = "MARK_PRICE";
    public const string CONTRACT_PRICE = "CONTRACT_PRICE";
}
