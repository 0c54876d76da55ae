/*
 * Builds cancel parameters for a symbol. An optional id array is packed into a single bracketed,
 * comma-joined string.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceCancelOrdersQueryParams : BinanceQueryParams
    {
        public BinanceCancelOrdersQueryParams(string symbol, long[] orderIdArray)
        {
            Symbol = symbol;

            if (orderIdArray != null)
            {
                // Ids {1, 2, 3} become "[1,2,3]" and an empty array becomes "[]", while a null
                // array sets nothing.
                OrderIdList = "[" + string.Join(',', orderIdArray) + "]";
            }
        }

        [AliasAs("symbol")] public string Symbol { get; set; }

        [AliasAs("orderIdList")] public string OrderIdList { get; set; }
    }
}
