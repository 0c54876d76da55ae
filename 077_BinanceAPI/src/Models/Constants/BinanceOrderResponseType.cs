/*
 * Order response detail levels for placing orders: ACK, RESULT or FULL.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceOrderResponseType
{
    public const string ACK = "ACK";
    public const string RESULT = "RESULT";
    public const string FULL = "FULL";
}
