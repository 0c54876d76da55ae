/*
 * Two order types: a close-only stop type built on the limit type, and a trailing-stop type whose
 * settings, confirmation texts, deal-ticket rows, fill price and default prices all depend on
 * values carried in AdditionalParameters. The stop type only reshapes the settings form and
 * defaults to GTC and the market working type unless an order is being modified. The trailing-stop
 * type seeds its form from the symbol's last price and tick. It reads offset, callback rate,
 * working type and time in force back out of AdditionalParameters for its messages and validates
 * against the vendor's comment rules.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BinanceVendor
{
    /// <summary>
    /// Reuses the limit order type's behaviour but reports the stop resource as both Id and Name,
    /// and it is offered only for closing orders.
    /// </summary>
    internal class BnStopOrderType : LimitOrderType
    {
        public override string Id => Resources.BnOrderTypeStop;

        public override string Name => Resources.BnOrderTypeStop;

        public override string Abbreviation => Resources.AbbrevLimit;

        public BnStopOrderType(params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
            base.Usage = OrderTypeUsage.CloseOrder;
            SLTPPriceMeasurement = PriceMeasurement.Offset;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);

            BnTimeInForce timeInForce = BnTimeInForce.GTC;
            string workingType = Resources.TitleMarket;

            // As in the other stop types, only modify requests pull the time in force and working
            // type from the order; new ones use GTC and the market title.
            if (parameters.Type == RequestType.ModifyOrder)
            {
                timeInForce = Convert.GetOrderType(parameters.AdditionalParameters);
                workingType = Convert.GetWorkingType(parameters.AdditionalParameters);
            }

            Convert.AddOrUpdateItem(settings, 100, timeInForce);
            Convert.AddOrUpdateItem(settings, 110, workingType);
            Convert.RemoveTimeInForce(settings, 200);
            return settings;
        }
    }

    /// <summary>
    /// Holds the vendor only for the comment rules used in validation.
    /// </summary>
    internal class BnTrailingStopOrderType : TrailingStopOrderType
    {
        private readonly BnVendor vendor;

        public BnTrailingStopOrderType(BnVendor vendor, params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
            this.vendor = vendor;

            base.Usage = OrderTypeUsage.Order;
            SLTPPriceMeasurement = PriceMeasurement.Offset;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);
            
            // The transaction-id item from the base settings is dropped when present; when there
            // is no such item this step does nothing.
            var transactionItem = settings.GetItemByName(Resources.BnTransactionId);
            
            if (transactionItem != null)
            {
                settings.Remove(transactionItem);
            }

            // Fallbacks kept when the last price is NaN or, for tick and precision, when no
            // variable tick covers it: tick 0.00001 with 5 decimals, activation price 0 and
            // callback rate 0.1.
            double tickSize = 0.00001;
            int precision = 5;
            double activationPrice = 0;
            double callbackRate = 0.1;
            
            BnTimeInForce timeInForce = BnTimeInForce.GTC;
            string workingType = Resources.TitleMarket; 

            // With a last price of, say, 25000.5, the tick and precision come from the variable
            // tick covering that price, if any, and the activation price starts at 25000.5.
            if (!double.IsNaN(parameters.Symbol.Last))
            {
                VariableTick variableTick = parameters.Symbol.FindVariableTick(parameters.Symbol.Last);

                if (variableTick != null)
                {
                    tickSize = variableTick.TickSize;
                    precision = variableTick.Precision;
                }
                
                activationPrice = parameters.Symbol.Last;
            }
            
            // On modify, the order's trigger price replaces the last-price activation, and the
            // callback rate, time in force and working type come from AdditionalParameters, while
            // tick size and precision still follow the last price.
            if (parameters.Type == RequestType.ModifyOrder)
            {
                activationPrice = parameters.TriggerPrice;
                callbackRate = Convert.GetCallbackRate(parameters.AdditionalParameters);
                timeInForce = Convert.GetOrderType(parameters.AdditionalParameters);
                workingType = Convert.GetWorkingType(parameters.AdditionalParameters);
            }
            
            // The tick size and precision are passed together with the activation price only, not
            // with the other three values.
            Convert.AddOrUpdateItem(settings, tickSize, precision, 100, activationPrice);
            Convert.AddOrUpdateItem(settings, 110, callbackRate);
            Convert.AddOrUpdateItem(settings, 115, timeInForce);
            Convert.AddOrUpdateItem(settings, 120, workingType);
            return settings;
        }
        

        /// <summary>
        /// Builds the place text from the side, the type name, the time in force formatted with the
        /// expiration time, the quantity in lots or units per the display setting, the symbol, the
        /// offset from AdditionalParameters formatted as a price, and the account.
        /// </summary>
        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, FormatSettings formatSettings)
        {
            string timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);
            double offset = Convert.GetOffset(placeRequest.AdditionalParameters);

            return placeRequest.Side
                + Resources.MessageOrder + Name
                + Resources.MessageAt + timeInForce
                + Resources.MessageOrderQuantity 
                + placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots)
                + Resources.MessageOrder + placeRequest.Symbol
                + Resources.MessagePricePoint
                + placeRequest.Symbol.FormatPrice(offset)
                + Resources.MessageOrderAccount + placeRequest.Account;
        }

        /// <summary>
        /// Follows the place text's layout, prefixed with the order id and extended with the
        /// callback rate in current-culture format and the SL/TP confirmation part.
        /// </summary>
        protected override string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, FormatSettings formatSettings)
        {
            string timeInForce = modifyRequest.TimeInForce.Format(modifyRequest.ExpirationTime);
            double offset = Convert.GetOffset(modifyRequest.AdditionalParameters);
            double callbackRate = Convert.GetCallbackRate(modifyRequest.AdditionalParameters);

            return Resources.MessageOrderModify + modifyRequest.OrderId
                + Resources.SeparatorAdditInfo + modifyRequest.Side
                + Resources.MessageOrder + Name
                + Resources.MessageAt + timeInForce
                + Resources.MessageOrderQuantity
                + modifyRequest.Symbol.FormatQuantity(modifyRequest.Quantity, formatSettings.DisplayQuantityInLots)
                + Resources.MessageOrder + modifyRequest.Symbol
                + Resources.MessagePricePoint + modifyRequest.Symbol.FormatPrice(offset)
                + Resources.Offset + callbackRate.ToString(System.Globalization.CultureInfo.CurrentCulture)
                + Resources.PriceSLTP + GetSLTPComfirmMessage(modifyRequest)
                + Resources.MessageOrderAccount + modifyRequest.Account;
        }

        public override string GetCancelConfirmMessage(CancelOrderRequestParameters cancelRequest, FormatSettings formatSettings)
        {
            // A null request, or a request without an order, yields an empty string instead of a
            // message.
            IOrder order = cancelRequest?.Order;
            if (order == null)
            {
                return string.Empty;
            }

            double triggerPrice = cancelRequest.Order.TriggerPrice;

            // The callback rate is taken from the order's additional info item whose Id matches
            // the callback resource; without such an item the text shows 0.
            double callbackRate = 0; // from additional
            var callbackItem = order.AdditionalInfo.FirstOrDefault(x => ((AdditionalInfoItemBasic)x).Id == Resources.BnCallbackId);
            if (callbackItem != null)
            {
                callbackRate = (double)((AdditionalInfoItemBasic)callbackItem).Value;
            }

            return Resources.MessageOrderCancel + order.Id
                + Resources.MessageOrderSide + order.Side
                + Resources.MessageOrder + Format(order.PositionId, order.GroupId)
                + Resources.MessageAt + order.TimeInForce
                + Resources.MessageOrderQuantity
                + order.Symbol.FormatQuantity(order.TotalQuantity, formatSettings.DisplayQuantityInLots)
                + Resources.MessageOrder + order.Symbol.Name
                + Resources.MessagePricePoint + order.Symbol.FormatPrice(triggerPrice)
                + Resources.Offset + callbackRate
                + Resources.MessageCallbackSuffix
                + Resources.MessageOrderAccount + order.Account
                + Resources.MessageConfirm;
        }

        public override IList<DealTicketItem> GetDealTicketItems(OrderRequestParameters request)
        {
            // Appends two rows after the base rows: the offset formatted with its resource
            // template, and the callback rate followed by the percent suffix, so 0.1 is shown as
            // 0.1 plus the suffix.
            IList<DealTicketItem> items = base.GetDealTicketItems(request);

            double offset = Convert.GetOffset(request.AdditionalParameters);
            double callbackRate = Convert.GetCallbackRate(request.AdditionalParameters);

            items.Add(new DealTicketItem(Resources.BnDealTicketOffset, request.Symbol.FormatOffset(offset, Resources.BnDealTicketOffsetValue), 5500));
            items.Add(new DealTicketItem(Resources.BnDealTicketCallbackRate, string.Format("{0}{1}", callbackRate, Resources.PercentSuffix), 5510));

            return items;
        }

        protected override string GetAdditionalPartConfirmMessage(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            List<string> parts = new List<string>();

            double offset = Convert.GetOffset(parameters.AdditionalParameters);
            // A zero offset is left out, so the text then starts with the callback rate.
            if (offset != 0)
            {
                parts.Add(parameters.Symbol.FormatPrice(offset));
            }

            double callbackRate = Convert.GetCallbackRate(parameters.AdditionalParameters);
            // The callback rate is held as a percent number and divided by 100 before formatting,
            // so 0.1 becomes 0.001.
            parts.Add((callbackRate / 100).ToString(Resources.PercentFormat));
            
            string workingType = Convert.GetWorkingType(parameters.AdditionalParameters);
            parts.Add(workingType);

            BnTimeInForce timeInForce = Convert.GetOrderType(parameters.AdditionalParameters);
            parts.Add(Resources.TitleTimeInForce + timeInForce.GetDescription());

            return string.Join(Resources.SeparatorAdditInfo, parts);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult result = base.ValidateOrderRequestParameters(parameters);

            if (result.State != ValidateState.Success)
            {
                return result;
            }

            // Validation returns the first non-success result: the base checks, then the
            // time-in-force check, then the comment rules from the vendor's Settings.
            result = ParameterValidator.ValidateTimeInForceOnlyBases(this, parameters);
            if (result.State != ValidateState.Success)
            {
                return result;
            }

            return ParameterValidator.ValidateCommentPattern(this, parameters, vendor.Settings.CommentPattern, vendor.Settings.CommentAllowedChars);
        }

        public override double GetFillPrice(OrderRequestParameters parameters)
        {
            // The fill price is the offset from AdditionalParameters, not a value from the
            // request's price fields.
            return Convert.GetOffset(parameters.AdditionalParameters);
        }

        public override void SetDefaultPrices(SettingItem[] settings, OrderRequestParameters parameters)
        {
            // Only a settings item named with the current-price resource is filled; without it the
            // method leaves the settings unchanged.
            var currentItem = settings.GetItemByName(Resources.TitleCurrent);
            if (currentItem == null)
            {
                return;
            }

            // ProcessNaN is given 0 for the case where the symbol's last price is NaN.
            currentItem.Value = CoreMath.ProcessNaN(parameters.Symbol.Last, 0);
        }
    }
}
