/*
 * Contract lifecycle status strings, running from pending trading through delivered.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceContractStatus
{
    public const string PENDING_TRADING = "PENDING_TRADING";
    public const string TRADING = "TRADING";
    public const string PRE_DELIVERING = "PRE_DELIVERING";
    public const string DELIVERING = "DELIVERING";
    public const string DELIVERED = "DELIVERED";
}
