/*
 * Defines a trailing-stop variant of the range stop order that adds an integer "Trailing Steps"
 * setting on top of the inherited range and stop settings. Its confirmation texts need both the
 * "Trailing Steps" and "Range" items from AdditionalParameters. When either is missing, they defer
 * to FXCMRangeOrderType. That class in turn defers to the stop-order text when "Range" is also
 * missing.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace FXCMVendor
{
    public class FXCMRangeTrailingStopOrderType : FXCMRangeOrderType
    {
        public FXCMRangeTrailingStopOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override string Id => nameof(FXCMRangeTrailingStopOrderType);
        public override string Name => "FXCM Range Trailing Stop";

        /// <summary>
        /// base here is FXCMRangeOrderType, so the list already holds the stop settings with the
        /// range settings applied before the trailing field is appended at the end.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            // Default 1 and Minimum 1, so the editor offers no value below one step.
            settings.Add(new SettingItemInteger("Trailing Steps", 1)
            {
                Text = "Trailing Steps",
                Minimum = 1
            });

            return settings;
        }
        /// <summary>
        /// Fallback trace: with "Range" present but "Trailing Steps" missing, the base range text
        /// is returned with this type's Name and no trailing steps. With neither item present, the
        /// plain stop text is returned, also under this type's Name.
        /// </summary>
        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, Utils.FormatSettings formatSettings)
        {
            var trailingStepsItem = placeRequest.AdditionalParameters.GetItemByName("Trailing Steps");
            if (trailingStepsItem is null)
                return base.GetPlaceConfirmMessage(placeRequest, formatSettings);

            var rangeItem = placeRequest.AdditionalParameters.GetItemByName("Range");
            if (rangeItem is null)
                return base.GetPlaceConfirmMessage(placeRequest, formatSettings);

            // Both casts unbox: Range must hold a double and Trailing Steps an int, otherwise
            // InvalidCastException is thrown.
            var range = (double)rangeItem.Value;
            var trailingSteps = (int)trailingStepsItem.Value;
            var timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);

            // Trailing steps follow the range directly, as in "Range: 3 Trailing Steps: 2"
            // followed by the symbol and the trigger price.
            return $"{placeRequest.Side} {Name} {timeInForce} {placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Range: {range} Trailing Steps: {trailingSteps} {placeRequest.Symbol}, Trigger Price: {placeRequest.Symbol.FormatPrice(placeRequest.TriggerPrice)} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(placeRequest)}, {placeRequest.Account}";
        }

        /// <summary>
        /// Makes the same two checks in the same order as the place confirmation, then builds the
        /// text with the order id in front.
        /// </summary>
        protected override string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, Utils.FormatSettings formatSettings)
        {
            var trailingStepsItem = modifyRequest.AdditionalParameters.GetItemByName("Trailing Steps");
            if (trailingStepsItem is null)
                return base.GetModifyConfirmMessage(modifyRequest, formatSettings);

            var rangeItem = modifyRequest.AdditionalParameters.GetItemByName("Range");
            if (rangeItem is null)
                return base.GetModifyConfirmMessage(modifyRequest, formatSettings);

            var range = (double)rangeItem.Value;
            var trailingSteps = (int)trailingStepsItem.Value;
            var timeInForce = modifyRequest.TimeInForce.Format(modifyRequest.ExpirationTime);

            return $"Modify {modifyRequest.OrderId} {modifyRequest.Side} {Name} {timeInForce} {modifyRequest.Symbol.FormatQuantity(modifyRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Range: {range} Trailing Steps: {trailingSteps} {modifyRequest.Symbol}, Trigger Price: {modifyRequest.Symbol.FormatPrice(modifyRequest.TriggerPrice)} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(modifyRequest)} {modifyRequest.Account}";
        }
    }
}
