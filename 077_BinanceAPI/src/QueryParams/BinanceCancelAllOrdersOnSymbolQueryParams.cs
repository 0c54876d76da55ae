/*
 * Cancels orders on one symbol, optionally limited to an id list, with an optional isolated flag.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceCancelAllOrdersOnSymbolQueryParams: BinanceCancelOrdersQueryParams
    {
        /// <summary>
        /// Forwards both arguments to the base; a null array leaves OrderIdList unset.
        /// </summary>
        public BinanceCancelAllOrdersOnSymbolQueryParams(string symbol, long[]? orderIdArray= null)
            :base(symbol, orderIdArray)
        {
        }

        [AliasAs("isIsolated")]
        public bool? IsIsolated { get; set; }
    }
}
