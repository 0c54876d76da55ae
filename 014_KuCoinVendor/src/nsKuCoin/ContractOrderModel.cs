/*
 * Builds the JSON body of a futures contract order by adding stop direction, stop price type,
 * leverage, reduce-only and close-order fields to FuturesOrderModel. The constructor is protected,
 * so callers obtain instances through the static Create overloads. Each overload constructs the
 * model, sets Stop and StopPriceType where it takes them, and passes its remaining arguments to
 * the matching inherited PopulateLimitOrderModel overload.
 */
namespace nsKuCoin
{
    using Newtonsoft.Json;

    using TradingPlatform.BusinessLayer;

    internal class ContractOrderModel : FuturesOrderModel
    {
        /// <summary>
        /// Stop and StopPriceType have private setters, so only the two stop-taking Create
        /// overloads assign them, through object initializers; every other instance leaves them
        /// null.
        /// </summary>
        [JsonProperty("stop")]
        public CryptoTriggerDirection? Stop { get; private set; }

        [JsonProperty("stopPriceType")]
        public CryptoStopPriceType? StopPriceType { get; private set; }

        [JsonProperty("leverage")]
        public int? Leverage{ get; set; }

        [JsonProperty("reduceOnly")]
        public bool? ReduceOnly{ get; set; }

        [JsonProperty("closeOrder")]
        public bool? CloseOrder{ get; set; }

        protected ContractOrderModel(KuCoinInstrument instrument)
            :base(instrument)
        {
        }

        /// <summary>
        /// Simplest overload: it passes only the request and quantity on, so no fill price, stop or
        /// margin data is added here.
        /// </summary>
        static internal ContractOrderModel Create(KuCoinInstrument instrument, KuCoinOrderRequestParameters requestParameters, double qty)
        {
            var model = new ContractOrderModel(instrument);

            model.PopulateLimitOrderModel(requestParameters, qty);

            return model;
        }

        static internal ContractOrderModel Create(KuCoinInstrument instrument, KuCoinOrderRequestParameters requestParameters, double qty, double fillPrice, CryptoTriggerDirection stop, CryptoStopPriceType priceType)
        {
            var model = new ContractOrderModel(instrument)
            {
                Stop = stop,
                StopPriceType = priceType,
            };

            model.PopulateLimitOrderModel(requestParameters, qty, fillPrice);

            return model;
        }

        /// <summary>
        /// A null leverage reaches PopulateLimitOrderModel as 0, because GetValueOrDefault is
        /// applied before the call.
        /// </summary>
        static internal ContractOrderModel Create(KuCoinInstrument instrument, KuCoinOrderRequestParameters requestParameters, double qty, double fillPrice, CryptoMarginMode marginMode, bool closeOrder, bool reduceOnly, double? leverage)
        {
            var model = new ContractOrderModel(instrument);

            model.PopulateLimitOrderModel(requestParameters, qty, fillPrice, marginMode, closeOrder, reduceOnly, leverage.GetValueOrDefault());

            return model;
        }

        /// <summary>
        /// Fullest overload: it sets the stop fields itself and forwards trigger price, margin
        /// mode, close/reduce flags and leverage (null becomes 0).
        /// </summary>
        static internal ContractOrderModel Create(KuCoinInstrument instrument, KuCoinOrderRequestParameters requestParameters, double qty, double fillPrice, double triggerPrice, CryptoTriggerDirection stop, CryptoMarginMode marginMode, CryptoStopPriceType priceType, bool closeOrder, bool reduceOnly, double? leverage)
        {
            var model = new ContractOrderModel(instrument)
            {
                Stop = stop,
                StopPriceType = priceType,
            };

            model.PopulateLimitOrderModel(requestParameters, qty, fillPrice, triggerPrice, marginMode, closeOrder, reduceOnly, leverage.GetValueOrDefault());

            return model;
        }
    }
}
