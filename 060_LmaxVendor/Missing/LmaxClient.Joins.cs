using System.Collections.Generic;
using Com.Lmax.Api.Account;
using Com.Lmax.Api.Order;
using Instrument = Com.Lmax.Api.OrderBook.Instrument;

namespace Com.Lmax.Api
{
    /// <summary>
    /// The vendor calls LmaxClient's members under obfuscated names; each one here is the client's own member.
    /// </summary>
    public partial class LmaxClient
    {


        internal List<Instrument> 낒() => GetInstruments();

        internal bool 낒(long instrumentId) => Subscribe(instrumentId);

        internal bool 낭(long instrumentId) => SubscribeOnTradingStatus(instrumentId);

        internal void 냎() => CheckAccountStateRequest();

        internal AccountDetails 냶() => GetBalance();

        internal Order.Order 냶(string orderId) => GetOrderByOrderId(orderId);

        internal Instrument 낿(long instrumentId) => GetInstrument(instrumentId);

        internal long 낿(string symbol) => GetInstrumentID(symbol);

        internal Instrument 낒(string key) => GetInstrument(key);

        internal bool 낿(OrderSpecification orderSpecification, out string error) => PlaceOrder(orderSpecification, out error);

        internal bool 낿(CancelOrderRequest cancelOrderRequest, string instructionId, out string error) => CancelOrder(cancelOrderRequest, instructionId, out error);

        internal bool 낿(ClosingOrderSpecification orderSpecification, out string error) => ClosePosition(orderSpecification, out error);

        internal string 낿(long instrumentId, string orderId, string orderCategory, decimal? stopLossPrice, decimal? takeProfitPrice) =>
            UpdateOrder(instrumentId, orderId, orderCategory, stopLossPrice, takeProfitPrice);
    }
}
