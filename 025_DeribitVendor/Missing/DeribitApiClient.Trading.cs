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
        internal DeribitAccountSummary GetAccountSummary(CancellationToken token, CurrencyType currency, bool extended, out DeribitError error) =>
            this.낿(token, currency, extended, out error);

        internal DeribitOrder[] GetOpenOrders(CancellationToken token, CurrencyType currency, out DeribitError error) => this.낿(token, currency, out error);

        internal DeribitPosition[] GetPositions(CancellationToken token, CurrencyType currency, out DeribitError error) => this.낒(token, currency, out error);

        internal bool PlaceOrder(CancellationToken token, string instrumentName, double amount, DeribitSide side, DeribitOrderType orderType, DeribitTimeInForce timeInForce, double price,
            double triggerPrice, bool postOnly, bool reduceOnly, DeribitTriggerType trigger, string label, out DeribitError error) =>
            this.낿(token, instrumentName, amount, side, orderType, timeInForce, price, triggerPrice, postOnly, reduceOnly, trigger, label, out error);

        internal bool EditOrder(CancellationToken token, string orderId, double amount, double price, double triggerPrice, bool postOnly, bool reduceOnly, out DeribitError error) =>
            this.낿(token, orderId, amount, price, triggerPrice, postOnly, reduceOnly, out error);

        internal bool CancelOrder(CancellationToken token, string orderId, out DeribitError error) => this.낿(token, orderId, out error);

        internal bool ClosePosition(CancellationToken token, string instrumentName, out DeribitError error) => this.낒(token, instrumentName, out error);

        internal bool CancelAllByInstrument(CancellationToken token, string instrumentName, out DeribitError error) => this.낭(token, instrumentName, out error);

        internal void SubscribePrivateChannels() => this.낒();

        internal void UnsubscribePrivateChannels() => this.낭();

        internal void Subscribe(Action<DeribitTicker> handler) => this.났냱 += handler;

        internal void Unsubscribe(Action<DeribitTicker> handler) => this.났냱 -= handler;

        internal DeribitTradeHistory GetUserTradesByInstrumentAndTime(CancellationToken token, string instrumentName, long start, long end, int count, bool includeOld, DeribitSorting sorting, out DeribitError error)
        {
            var request = new DeribitRequest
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
            return this.낿<DeribitTradeHistory>(request, token, out error)?.Result;
        }

        internal IList<DeribitTicker> GetBookSummaryByInstrument(string instrumentName, CancellationToken token, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = PublicDataSubKeys.endpoint_get_book_summary_by_instrument,
                Params = new Dictionary<string, object> { [냎낣.냎냪] = instrumentName }
            };
            return this.낿<IList<DeribitTicker>>(request, token, out error)?.Result ?? new List<DeribitTicker>();
        }

        /// <summary>The deposits report's name for the client's page of deposits.</summary>
        internal DeribitDeposit[] GetTransferList(CancellationToken token, CurrencyType currency, int count, int offset, out DeribitError error) => this.낿(token, currency, count, offset, out error);

        /// <summary>The exchange's transaction log (its public method name; the client names it nowhere).</summary>
        internal const string TransactionLogMethod = "private/get_transaction_log";

        /// <summary>One page of the transaction log's entries of a type in a period; a continuation from the previous page goes on from it.</summary>
        internal DeribitTransactionLogPage GetTransactionLog(CancellationToken token, CurrencyType currency, DateTime start, DateTime end, string query, int count, long? continuation, out DeribitError error)
        {
            var request = new DeribitRequest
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
        internal DeribitWithdrawal[] GetWithdrawals(CancellationToken token, CurrencyType currency, int offset, int count, out DeribitError error) => this.낭(token, currency, count, offset, out error);
    }
}
