/*
 * Returns a creation time in Unix milliseconds for a Binance order, using the first nonzero time
 * field it has and, if all are zero, the platform's current UTC time.
 */
namespace 낙;

using TradingPlatform.BusinessLayer;
using BinanceAPI.Models.Trading;

/// <summary>
/// 주문 처리 될 때 created 타임 없는 경우 도출 용도로 쓰임
/// </summary>
internal static class BinanceOrderExtensions
{
    extension(BinanceOrder order)
    {
        public long GetCreatedTime()
        {
            if (order.UpdateTime != 0L)
                return order.UpdateTime;

            if (order.Time != 0L)
                return order.Time;

            // Execution-only times are checked only after both base order times are zero.
            if (order is BinanceExecution execution)
            {
                if (execution.TransactionTime != 0L)
                    return execution.TransactionTime;

                if (execution.TriggerTime != 0L)
                    return execution.TriggerTime;
            }

            return Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds();
        }
    }
}
