/*
 * Builds stop-order requests on top of OrderRequest: each static Create overload constructs from a
 * template, fills the base fields through the matching Initialize overload and then sets the
 * stop-specific values. Stop and CancelAfter have private setters, so only these factories assign
 * them, while MarginMode stays publicly settable after creation.
 */
using Newtonsoft.Json;
using KuCoinVendor.API.SpotExchange;

namespace KuCoinVendor.API.SpotExchange.Data
{
    using KuCoinVendor.API.SpotExchange.Models;

    class StopOrder : OrderRequest
    {
        [JsonProperty("stop")]
        public StopType? Stop { get; private set; }

        [JsonProperty("cancelAfter")]
        public long? CancelAfter { get; private set; }

        [JsonProperty("marginMode")]
        public MarginMode? MarginMode { get; set; }

        public StopOrder(OrderTemplate template) : base(template)
        {
        }

        /// <summary>
        /// Size-only overload, so Stop and CancelAfter stay null.
        /// </summary>
        internal static StopOrder Create(OrderTemplate template, TradeSide side, double size)
        {
            var order = new StopOrder(template);
            order.Initialize(side, size);

            return order;
        }

        internal static StopOrder Create(OrderTemplate template, TradeSide side, double size, double price, StopType stop)
        {
            var order = new StopOrder(template);
            order.Initialize(side, size, price);
            order.Stop = stop;

            return order;
        }

        /// <summary>
        /// Sets CancelAfter but leaves Stop null; a null visibleSize reaches Initialize as 0
        /// through GetValueOrDefault.
        /// </summary>
        internal static StopOrder Create(OrderTemplate template, TradeSide side, double size, double price, TimeInForce timeInForce, long? cancelAfter, bool hidden, bool iceberg, double? visibleSize)
        {
            var order = new StopOrder(template);
            order.CancelAfter = cancelAfter;
            order.Initialize(side, size, price, timeInForce, hidden, iceberg, visibleSize.GetValueOrDefault());

            return order;
        }

        /// <summary>
        /// Full overload carrying both a limit price and a stop price plus the time-in-force,
        /// hidden and iceberg options; as above, a null visibleSize becomes 0.
        /// </summary>
        internal static StopOrder Create(OrderTemplate template, TradeSide side, double size, double price, double stopPrice, StopType stop, TimeInForce timeInForce, long? cancelAfter, bool hidden, bool iceberg, double? visibleSize)
        {
            var order = new StopOrder(template);
            order.CancelAfter = cancelAfter;
            order.Stop = stop;
            order.Initialize(side, size, price, stopPrice, timeInForce, hidden, iceberg, visibleSize.GetValueOrDefault());

            return order;
        }
    }
}
