/*
 * Order type strings sent in new-order requests and read back from order records.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceOrderType
{
    public const string LIMIT = "LIMIT";
    public const string MARKET = "MARKET";
    public const string STOP_LOSS = "STOP_LOSS";
    public const string STOP_LOSS_LIMIT = "STOP_LOSS_LIMIT";
    public const string TAKE_PROFIT = "TAKE_PROFIT";
    public const string TAKE_PROFIT_LIMIT = "TAKE_PROFIT_LIMIT";
    public const string LIMIT_MAKER = "LIMIT_MAKER";
    /// <summary>
    /// STOP, STOP_MARKET, TAKE_PROFIT_MARKET and TRAILING_STOP_MARKET are separate strings, not
    /// aliases of STOP_LOSS or TAKE_PROFIT.
    /// </summary>
    public const string STOP = "STOP";
    public const string STOP_MARKET = "STOP_MARKET";
    public const string TAKE_PROFIT_MARKET = "TAKE_PROFIT_MARKET";
    public const string TRAILING_STOP_MARKET = "TRAILING_STOP_MARKET";
}
