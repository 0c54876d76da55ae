/*
 * Execution type strings for order updates; they differ from the order status names, for example
 * PARTIAL_FILL versus PARTIALLY_FILLED.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceExecutionType
{
    public const string NEW = "NEW";
    public const string PARTIAL_FILL = "PARTIAL_FILL";
    public const string FILL = "FILL";
    public const string CANCELED = "CANCELED";
    public const string REJECTED = "REJECTED";
    public const string CALCULATED = "CALCULATED";
    public const string TRADE = "TRADE";
    public const string EXPIRED = "EXPIRED";
}
