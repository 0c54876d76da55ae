/*
 * Defines a limit order type with a trailing-steps setting. GetOrderSettings adds an integer
 * "Trailing Steps" field to the limit-order settings. The place and modify confirmations read that
 * field back from AdditionalParameters, and return the limit-order base texts unchanged when it is
 * absent.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace FXCMVendor
{
    public class FXCMTrailingLimitOrderType : LimitOrderType
    {
        public FXCMTrailingLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override string Id => nameof(FXCMTrailingLimitOrderType);
        public override string Name => "FXCM Trailing Limit";

        /// <summary>
        /// The trailing field is appended after all base limit settings; no range settings are
        /// applied here, unlike the range order types.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            // The item name is also the lookup key in both confirmation methods, so renaming it
            // here without updating them sends every confirmation to the base text.
            settings.Add(new SettingItemInteger("Trailing Steps", 1)
            {
                Text = "Trailing Steps",
                Minimum = 1
            });

            return settings;
        }

        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, Utils.FormatSettings formatSettings)
        {
            var trailingStepsItem = placeRequest.AdditionalParameters.GetItemByName("Trailing Steps");
            if (trailingStepsItem is null)
                return base.GetPlaceConfirmMessage(placeRequest, formatSettings);

            // Trailing Steps must hold a boxed int; any other type throws InvalidCastException on
            // unboxing.
            var trailingSteps = (int)trailingStepsItem.Value;
            var timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);

            // Shows the limit Price formatted through the symbol instead of a trigger price, as in
            // "Trailing Steps: 2" followed by the symbol and then "Price:".
            return $"{placeRequest.Side} {Name} {timeInForce} {placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Trailing Steps: {trailingSteps} {placeRequest.Symbol}, Price: {placeRequest.Symbol.FormatPrice(placeRequest.Price)} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(placeRequest)}, {placeRequest.Account}";
        }

        protected override string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, Utils.FormatSettings formatSettings)
        {
            var trailingStepsItem = modifyRequest.AdditionalParameters.GetItemByName("Trailing Steps");
            if (trailingStepsItem is null)
                return base.GetModifyConfirmMessage(modifyRequest, formatSettings);

            var trailingSteps = (int)trailingStepsItem.Value;
            var timeInForce = modifyRequest.TimeInForce.Format(modifyRequest.ExpirationTime);

            // Puts the order id in front and ends with the account after a space; otherwise it
            // mirrors the place text.
            return $"Modify {modifyRequest.OrderId} {modifyRequest.Side} {Name} {timeInForce} {modifyRequest.Symbol.FormatQuantity(modifyRequest.Quantity, formatSettings.DisplayQuantityInLots)}, Trailing Steps: {trailingSteps} {modifyRequest.Symbol}, Price: {modifyRequest.Symbol.FormatPrice(modifyRequest.Price)} {TradingPlatform.BusinessLayer.OrderType.GetSLTPComfirmMessage(modifyRequest)} {modifyRequest.Account}";
        }
    }
}
