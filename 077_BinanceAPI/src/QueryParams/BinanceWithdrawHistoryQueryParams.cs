/*
 * Reuses every deposit-history parameter unchanged: coin, status, time range, offset and limit.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceWithdrawHistoryQueryParams : BinanceDepositHistoryQueryParams
    {
    }
}
