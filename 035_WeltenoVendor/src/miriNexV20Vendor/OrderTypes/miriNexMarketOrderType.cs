/*
 * Market order type whose settings are the base settings extended by the helper with a market
 * range and then a comment, and whose confirmation text mentions the market range when it is in
 * use.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace miriNexV20Vendor.OrderTypes
{
    class miriNexMarketOrderType : MarketOrderType
    {
        public miriNexMarketOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            miriNexOrderTypeHelper.AddMarketRange(settings);
            miriNexOrderTypeHelper.AddComment(settings);
            return settings;
        }

        /// <summary>
        /// Builds the text as side, name with formatted time in force, quantity, optional market
        /// range, symbol, SL/TP text and optional account. The range part appears only when
        /// useMarketRange exists and is true and marketRange also exists; a range of 5 adds "
        /// Market range: 5 ticks".
        /// </summary>
        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, FormatSettings formatSettings)
        {
            var tif = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);
            var marketRange = string.Empty;
            var item = placeRequest.AdditionalParameters.GetItemByName("useMarketRange");
            if (item != null
                && (bool)item.Value)
            {
                item = placeRequest.AdditionalParameters.GetItemByName("marketRange");
                if (item != null)
                {
                    marketRange = $" Market range: {item.Value} ticks";
                }
            }

            return $"{placeRequest.Side} {Name}({tif}) {placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots, false)}{marketRange} {placeRequest.Symbol} {GetSLTPComfirmMessage(placeRequest)}" +
                    $"{(placeRequest.Account != null ? $" for {placeRequest.Account}" : string.Empty)}";
        }
    }
}
