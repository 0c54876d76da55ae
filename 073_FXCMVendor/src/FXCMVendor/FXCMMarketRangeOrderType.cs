/*
 * Defines a market order type that adds range settings to the base market-order settings and shows
 * the range in its place and modify confirmation texts. GetOrderSettings passes the base list
 * through OrderSettingsHelper.ApplyRangeSettings. Both confirmation methods read the item named
 * "Range" back from the request's AdditionalParameters. When that item is absent, they fall back
 * to the base market-order text.
 */
using System.Collections.Generic;
using Helpers;
using TradingPlatform.BusinessLayer;

namespace FXCMVendor
{
    public class FXCMMarketRangeOrderType : MarketOrderType
    {
        public FXCMMarketRangeOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override string Id => "FXCMMarketRangeOrderType";
        public override string Name => "FXCM Market Range";

        /// <summary>
        /// The base list is built first, so the range helper works on the same list instance that
        /// is returned.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            OrderSettingsHelper.ApplyRangeSettings(parameters, settings);

            return settings;
        }

        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, Utils.FormatSettings formatSettings)
        {
            // The lookup uses the exact name "Range"; without it the request is confirmed as a
            // plain market order.
            var rangeItem = placeRequest.AdditionalParameters.GetItemByName("Range");
            if (rangeItem is null)
                return base.GetPlaceConfirmMessage(placeRequest, formatSettings);

            // Value must hold a boxed double, or unboxing throws InvalidCastException; a range of
            // 3.0 prints as "Range: 3".
            var range = (double)rangeItem.Value;
            var timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);

            // The account is appended with a leading comma only when Account is not null, so a
            // request without an account ends after the SL/TP text.
            return $"{placeRequest.Side} {Name} {timeInForce} {placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Range: {range} {placeRequest.Symbol} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(placeRequest)}{(placeRequest.Account is null ? string.Empty : $", {placeRequest.Account}")}";
        }

        protected override string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, Utils.FormatSettings formatSettings)
        {
            var rangeItem = modifyRequest.AdditionalParameters.GetItemByName("Range");
            if (rangeItem is null)
                return base.GetModifyConfirmMessage(modifyRequest, formatSettings);

            var range = (double)rangeItem.Value;
            var timeInForce = modifyRequest.TimeInForce.Format(modifyRequest.ExpirationTime);

            // Unlike the place text, the account follows a space and is appended without a null
            // check.
            return $"Modify {modifyRequest.OrderId} {modifyRequest.Side} {Name} {timeInForce} {modifyRequest.Symbol.FormatQuantity(modifyRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Range: {range} {modifyRequest.Symbol} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(modifyRequest)} {modifyRequest.Account}";
        }
    }
}
