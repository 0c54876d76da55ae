/*
 * Defines a stop-limit order type with the id and name "Trigger limit". It takes the base settings
 * and, for any symbol that is not Spot, adds the extra items built by HuobiGlobalVendorState.
 */
using TradingPlatform.BusinessLayer;

namespace HuobiGlobalFullVendor.API
{
    class HuobiGlobalTriggerLimitOrderType : StopLimitOrderType
    {
        internal const string TriggerLimitId = "Trigger limit";
        private readonly IHuobiGlobalAPI api;

        public override string Id => TriggerLimitId;
        public override string Name => TriggerLimitId;

        /// <summary>
        /// The api is kept only for symbol lookups in GetOrderSettings; the allowed time-in-force
        /// values go to the base.
        /// </summary>
        public HuobiGlobalTriggerLimitOrderType(IHuobiGlobalAPI Api, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
            api = Api;
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            // If the symbol cannot be found, the base settings are returned unchanged.
            if (!api.GetSymbolState(parameters.SymbolId, out var symbol))
                return settings;

            if (symbol.SymbolType != HuobiGlobalSymbolType.Spot)
            {
                // Only HuobiSwapUsdtSymbol gets the margin-mode item. The order-type selector is
                // added with value false, so it gets no relation to Comment or OrderPriceType.
                if (symbol is HuobiSwapUsdtSymbol)
                {
                    HuobiGlobalVendorState.AddMarginModeTo(settings);
                }

                HuobiGlobalVendorState.AddOrderTypeTo(settings, false);

                HuobiGlobalVendorState.AddCommentTo(settings);
            }

            return settings;
        }
    }
}
