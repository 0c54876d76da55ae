/*
 * A stop order type that adds one integer setting, with a default and minimum of 1, to the base
 * order settings. It also builds its own place and modify confirmation text whenever a request's
 * additional parameters carry that setting. The settings list and both confirmation methods find
 * the setting through the same string-table key, so the setting a user fills in is the one the
 * messages read back. If the setting is absent, the base type's messages are used.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using StringTables;

namespace FXCMVendor
{
    public class FXCMTrailingStopOrderType : StopOrderType
    {
        /// <summary>
        /// Passes the allowed time-in-force values straight to the base stop type.
        /// </summary>
        public FXCMTrailingStopOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        { }

        public override string Id => StringTable.낒났();

        /// <summary>
        /// Also used as the order-type label inside both confirmation messages.
        /// </summary>
        public override string Name => StringTable.낒낡();

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            // Appends to the list the base returns, so base settings come first and the integer
            // setting last.
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);

            // Name and Text share one string-table entry, and the confirmation methods look the
            // setting up by that name.
            settings.Add(new SettingItemInteger(StringTable.낒냟(), 1)
            {
                Text = StringTable.낒냟(),
                Minimum = 1
            });

            return settings;
        }

        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, FormatSettings formatSettings)
        {
            var offset = placeRequest.AdditionalParameters.GetItemByName(StringTable.낒냟());
            // The request was built without this setting, so the generic stop confirmation is
            // shown.
            if (offset is null)
                return base.GetPlaceConfirmMessage(placeRequest, formatSettings);

            // Value must hold a boxed int, or the unboxing cast throws. Widened to double for
            // printing, 5 still prints as "5".
            double offsetValue = (int)offset.Value;

            // The expiration time is passed so the time-in-force text can include it.
            var timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);
            // Parts appear in this order: side, name, time in force, quantity, setting value,
            // symbol, trigger price, SL/TP text, account.
            return $"{placeRequest.Side}{StringTable.낒낸()}" +
                       $"{Name}{StringTable.낒낚()}" +
                       $"{timeInForce}{StringTable.낒냸()}" +
                       $"{placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots)}{StringTable.낒낸()}{StringTable.낒넑()}" +
                       $"{offsetValue}{StringTable.낒낸()}" +
                       $"{placeRequest.Symbol}{StringTable.낒넏()}" +
                       $"{placeRequest.Symbol.FormatPrice(placeRequest.TriggerPrice)}{StringTable.낒낸()}" +
                       $"{OrderType.GetSLTPComfirmMessage(placeRequest)}{StringTable.낒낽()}" +
                       $"{placeRequest.Account}";
        }

        protected override string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, FormatSettings formatSettings)
        {
            var offset = modifyRequest.AdditionalParameters.GetItemByName(StringTable.낒냟());
            if (offset is null)
                return base.GetModifyConfirmMessage(modifyRequest, formatSettings);

            double offsetValue = (int)offset.Value;
            var timeInForce = modifyRequest.TimeInForce.Format(modifyRequest.ExpirationTime);
            // Same layout as the place message, with the order id added in front.
            return $"{StringTable.낒냵()}{modifyRequest.OrderId}{StringTable.낒냚()}" +
                       $"{modifyRequest.Side}{StringTable.낒낸()}" +
                       $"{Name}{StringTable.낒낚()}" +
                       $"{timeInForce}{StringTable.낒냸()}" +
                       $"{modifyRequest.Symbol.FormatQuantity(modifyRequest.Quantity, formatSettings.DisplayQuantityInLots)}{StringTable.낒낸()}{StringTable.낒넑()}" +
                       $"{offsetValue}{StringTable.낒낸()}" +
                       $"{modifyRequest.Symbol}{StringTable.낒넏()}" +
                       $"{modifyRequest.Symbol.FormatPrice(modifyRequest.TriggerPrice)}{StringTable.낒낸()}" +
                       $"{OrderType.GetSLTPComfirmMessage(modifyRequest)}{StringTable.낒낽()}" +
                       $"{modifyRequest.Account}";
        }
    }
}
