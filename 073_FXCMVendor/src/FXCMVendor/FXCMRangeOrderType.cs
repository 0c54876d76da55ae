/*
 * Defines a stop order type that carries a range. GetOrderSettings takes the stop-order settings
 * and passes them to OrderSettingsHelper.ApplyRangeSettings. The confirmation methods read the
 * "Range" item back out of AdditionalParameters to describe the order, and fall back to the
 * stop-order texts when that item is missing. FXCMRangeTrailingStopOrderType derives from this
 * class and reuses its settings and, as a fallback, its confirmation texts.
 */
using System.Collections.Generic;
using Helpers;
using TradingPlatform.BusinessLayer;

namespace FXCMVendor
{
    public class FXCMRangeOrderType : StopOrderType
    {
        public FXCMRangeOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        /// <summary>
        /// nameof keeps the id in step with the class name, giving "FXCMRangeOrderType".
        /// </summary>
        public override string Id => nameof(FXCMRangeOrderType);
        public override string Name => "FXCM Range";

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            OrderSettingsHelper.ApplyRangeSettings(parameters, settings);

            return settings;
        }


        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, Utils.FormatSettings formatSettings)
        {
            // Without a "Range" item the order is described as a plain stop order.
            var rangeItem = placeRequest.AdditionalParameters.GetItemByName("Range");
            if (rangeItem is null)
                return base.GetPlaceConfirmMessage(placeRequest, formatSettings);

            // Value must be a boxed double, or unboxing throws InvalidCastException.
            var range = (double)rangeItem.Value;
            var timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);

            // Name is virtual, so when a derived type falls back here the text carries that type's
            // name. The trigger price is formatted through the symbol, while the range is printed
            // as the raw double.
            return $"{placeRequest.Side} {Name} {timeInForce} {placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Range: {range} {placeRequest.Symbol}, Trigger Price: {placeRequest.Symbol.FormatPrice(placeRequest.TriggerPrice)} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(placeRequest)}, {placeRequest.Account}";
        }

        protected override string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, Utils.FormatSettings formatSettings)
        {
            var rangeItem = modifyRequest.AdditionalParameters.GetItemByName("Range");
            if (rangeItem is null)
                return base.GetModifyConfirmMessage(modifyRequest, formatSettings);

            var range = (double)rangeItem.Value;
            var timeInForce = modifyRequest.TimeInForce.Format(modifyRequest.ExpirationTime);

            // Same layout as the place text, prefixed with the order id; the account follows a
            // space instead of a comma.
            return $"Modify {modifyRequest.OrderId} {modifyRequest.Side} {Name} {timeInForce} {modifyRequest.Symbol.FormatQuantity(modifyRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Range: {range} {modifyRequest.Symbol}, Trigger Price: {modifyRequest.Symbol.FormatPrice(modifyRequest.TriggerPrice)} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(modifyRequest)} {modifyRequest.Account}";
        }
    }
}
