/*
 * Models an order as the exchange reports it and merges later reports for the same order into an
 * existing instance. The merge goes through one observer shared by all orders, created in the
 * static constructor. Quantities, prices, time in force, status, timestamp and peg offset carry
 * the observable attribute, all with scope None, while ids, symbol, side, order type, transact
 * time, peg type and text carry none. Execution reports derive from this class, so they inherit
 * the same fields and merge.
 */
using Bitmex.Api.Business;
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexOrder
    {
        /// <summary>
        /// Typed on the base order, so an execution, which derives from this class, goes through
        /// the same observer.
        /// </summary>
        private static readonly BitmexTypeObserver<BitmexOrder> observer;

        static BitmexOrder()
        {
            BitmexOrder.observer = new BitmexTypeObserver<BitmexOrder>();
        }

        #region All Properties

        [JsonProperty(PropertyName = "orderID")]
        public String OrderId { get; private set; }

        [JsonProperty(PropertyName = "clOrdID")]
        public String ClientOrderId { get; private set; }

        [JsonProperty(PropertyName = "clOrdLinkID")]
        public String ClientOrderLinkId { get; private set; }

        /// <summary>
        /// Account is a non-nullable number, so a payload without it deserializes as 0.
        /// </summary>
        [JsonProperty(PropertyName = "account")]
        public Int64 AccountId { get; private set; }

        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; private set; }

        [JsonProperty(PropertyName = "side")]
        public BitmexSide? Side { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "orderQty")]
        public Double? OrderQuantity { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "leavesQty")]
        public Double? LeavesQuantity { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "displayQty")]
        public Double? DisplayQuantity { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "price")]
        public Double? Price { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "stopPx")]
        public Double? StopPrice { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "avgPx")]
        public Double? FillPrice { get; private set; }

        [JsonProperty(PropertyName = "ordType")]
        public BitmexOrderType? OrderType { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "timeInForce")]
        public BitmexTimeInForce? TimeInForce { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "ordStatus")]
        public BitmexOrderStatus? Status { get; private set; }

        [JsonProperty(PropertyName = "transactTime")]
        public DateTime? TransactTime { get; private set; }

        /// <summary>
        /// Timestamp is non-nullable, so a missing value stays at the DateTime default, unlike the
        /// nullable transact time.
        /// </summary>
        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "timestamp")]
        public DateTime Timestamp { get; private set; }

        [JsonProperty(PropertyName = "pegPriceType")]
        public BitmexPegPriceType PegPriceType { get; private set; }

        [BitmexObservable(BitmexObservableScope.None)]
        [JsonProperty(PropertyName = "pegOffsetValue")]
        public Double? PegOffsetValue { get; private set; }

        [JsonProperty(PropertyName = "text")]
        public String Text { get; private set; }

        [JsonProperty(PropertyName = "execInst")]
        public String ExecutionInstructions { get; private set; }

        #endregion All Properties

        /// <summary>
        /// Passes this instance and the newer report to the observer; the returned scope is
        /// ignored, so any effect lies entirely within that call and callers learn nothing about
        /// which fields changed.
        /// </summary>
        public void Update(BitmexOrder bitmexOrder)
        {
            BitmexOrder.observer.CheckForChanges(this, bitmexOrder);
        }
    }
}
