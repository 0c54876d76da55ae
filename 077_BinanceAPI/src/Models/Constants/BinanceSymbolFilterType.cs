/*
 * Symbol filter type strings as they appear in exchange information filter lists.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceSymbolFilterType
{
    public const string PRICE_FILTER = "PRICE_FILTER";
    public const string PERCENT_PRICE = "PERCENT_PRICE";
    public const string LOT_SIZE = "LOT_SIZE";
    /// <summary>
    /// MIN_NOTIONAL, MAX_NOTIONAL and NOTIONAL are three distinct filter names, so a lookup has to
    /// use the exact name returned.
    /// </summary>
    public const string MIN_NOTIONAL = "MIN_NOTIONAL";
    public const string MAX_NOTIONAL = "MAX_NOTIONAL";
    public const string NOTIONAL = "NOTIONAL";
    public const string ICEBERG_PARTS = "ICEBERG_PARTS";
    public const string MARKET_LOT_SIZE = "MARKET_LOT_SIZE";
    public const string MAX_NUM_ORDERS = "MAX_NUM_ORDERS";
    public const string MAX_NUM_ALGO_ORDERS = "MAX_NUM_ALGO_ORDERS";
    public const string TRAILING_DELTA = "TRAILING_DELTA";
}
