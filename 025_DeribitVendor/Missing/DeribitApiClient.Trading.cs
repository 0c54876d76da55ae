// The trading vendor (DeribitTradingVendor) names the signed client DeribitClient and calls its requests by readable
// names; these join each name to the client's own request (src/_/DeribitApiClient.cs), in the order the part lists them
// (constants.cs JRpcMethods: account summary, open orders, positions; subscribe, unsubscribe). The requests the signed
// client lacks (user trades, book summary, the funding report's transaction log) are sent under the method names of constants.cs, with
// the client's own parameter keys.
using DeribitVendor;
using TradingPlatform.VendorAPI.Deribit;

namespace 냎
{
    internal partial class DeribitApiClient
    {
        internal 냎냔 GetAccountSummary(CancellationToken token, 냎냻 currency, bool extended, out 냎냼 error) =>
            this.낿(token, currency, extended, out error);

        internal 냎냚[] GetOpenOrders(CancellationToken token, 냎냻 currency, out 냎냼 error) => this.낿(token, currency, out error);

        internal 냎넁[] GetPositions(CancellationToken token, 냎냻 currency, out 냎냼 error) => this.낒(token, currency, out error);

        internal bool PlaceOrder(CancellationToken token, string instrumentName, double amount, DeribitSide side, DeribitOrderType orderType, DeribitTimeInForce timeInForce, double price,
            double triggerPrice, bool postOnly, bool reduceOnly, DeribitTriggerType trigger, string label, out 냎냼 error) =>
            this.낿(token, instrumentName, amount, side, orderType, timeInForce, price, triggerPrice, postOnly, reduceOnly, trigger, label, out error);

        internal bool EditOrder(CancellationToken token, string orderId, double amount, double price, double triggerPrice, bool postOnly, bool reduceOnly, out 냎냼 error) =>
            this.낿(token, orderId, amount, price, triggerPrice, postOnly, reduceOnly, out error);

        internal bool CancelOrder(CancellationToken token, string orderId, out 냎냼 error) => this.낿(token, orderId, out error);

        internal bool ClosePosition(CancellationToken token, string instrumentName, out 냎냼 error) => this.낒(token, instrumentName, out error);

        internal bool CancelAllByInstrument(CancellationToken token, string instrumentName, out 냎냼 error) => this.낭(token, instrumentName, out error);

        internal void SubscribePrivateChannels() => this.낒();

        internal void UnsubscribePrivateChannels() => this.낭();

        internal void Subscribe(Action<냎낕> handler) => this.났냱 += handler;

        internal void Unsubscribe(Action<냎낕> handler) => this.났냱 -= handler;

        internal 냎낶 GetUserTradesByInstrumentAndTime(CancellationToken token, string instrumentName, long start, long end, int count, bool includeOld, 냎냐 sorting, out 냎냼 error)
        {
            var request = new 냎냧
            {
                Method = JRpcMethods.api_private_user_trades_by_instrument_and_time,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎냪] = instrumentName,
                    [냎낣.냎냟] = start,
                    [냎낣.냎넑] = end,
                    [냎낣.냎났] = count,
                    [냎낣.냎낡] = includeOld,
                    [냎낣.냎낲] = sorting.GetEnumMember()
                }
            };
            return this.낿<냎낶>(request, token, out error)?.Result;
        }

        internal IList<냎낕> GetBookSummaryByInstrument(string instrumentName, CancellationToken token, out 냎냼 error)
        {
            var request = new 냎냧
            {
                Method = PublicDataSubKeys.endpoint_get_book_summary_by_instrument,
                Params = new Dictionary<string, object> { [냎낣.냎냪] = instrumentName }
            };
            return this.낿<IList<냎낕>>(request, token, out error)?.Result ?? new List<냎낕>();
        }

        /// <summary>The deposits report's name for the client's page of deposits.</summary>
        internal 냎낚[] GetTransferList(CancellationToken token, 냎냻 currency, int count, int offset, out 냎냼 error) => this.낿(token, currency, count, offset, out error);

        /// <summary>The exchange's transaction log (its public method name; the client names it nowhere).</summary>
        internal const string TransactionLogMethod = "private/get_transaction_log";

        /// <summary>One page of the transaction log's entries of a type in a period; a continuation from the previous page goes on from it.</summary>
        internal DeribitTransactionLogPage GetTransactionLog(CancellationToken token, 냎냻 currency, DateTime start, DateTime end, string query, int count, long? continuation, out 냎냼 error)
        {
            var request = new 냎냧
            {
                Method = TransactionLogMethod,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎넁] = currency.GetEnumMember(),
                    [냎낣.냎냟] = new DateTimeOffset(start).ToUnixTimeMilliseconds(),
                    [냎낣.냎넑] = new DateTimeOffset(end).ToUnixTimeMilliseconds(),
                    ["query"] = query,
                    [냎낣.냎났] = count
                }
            };
            if (continuation != null)
                request.Params["continuation"] = continuation.Value;
            return this.낿<DeribitTransactionLogPage>(request, token, out error)?.Result;
        }

        /// <summary>The withdrawals report's name (offset before count) for the client's page of withdrawals.</summary>
        internal 냎낾[] GetWithdrawals(CancellationToken token, 냎냻 currency, int offset, int count, out 냎냼 error) => this.낭(token, currency, count, offset, out error);
    }
}
