/*
 * Binance-specific order types add extra settings and checks on top of the platform's limit,
 * market, stop-limit and OCO types. Each override first takes the base type's settings or
 * validation result, then appends or checks its own items, so base rules run first everywhere
 * except the OCO validator, which replaces them. The limit, market and stop-limit types keep the
 * vendor only to read its comment pattern and allowed characters during validation. The
 * confirmation-text overrides build the dialog message from localized separators and labels taken
 * from Strings.
 */
using System;
using BinanceVendor.Resources;
using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Common
{
    /// <summary>
    /// Limit type that adds an iceberg quantity option and a comment option to the base settings,
    /// and validates both.
    /// </summary>
    class BinanceLimitOrderType : LimitOrderType
    {
        /// <summary>
        /// Vendor whose Settings supply the comment pattern and the allowed characters checked
        /// during validation.
        /// </summary>
        private readonly BinanceTradingVendor vendor;

        public BinanceLimitOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
            this.vendor = vendor;
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            // The base settings come first, then the iceberg option and then the comment option
            // are appended to the same list.
            return base.GetOrderSettings(parameters, formatSettings).AddIcebergOption(parameters, 100).AddCommentOption(110);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            // Checks run in the order base, iceberg, comment, and the first result that is not
            // Valid is returned at once, so only one message surfaces and base errors take
            // precedence.
            var result = base.ValidateOrderRequestParameters(parameters);
            if (result.State != ValidateState.Valid)
                return result;

            result = OrderValidator.ValidateIceberg(this, parameters);
            if (result.State != ValidateState.Valid)
                return result;

            result = OrderValidator.ValidateComment(this, parameters, vendor.Settings.CommentPattern, vendor.Settings.CommentAllowedChars);
            if (result.State != ValidateState.Valid)
                return result;

            return ValidateResult.Valid;
        }

        protected override string GetAdditionalPartConfirmMessage(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            // Iceberg text is added to the confirmation only when an iceberg quantity was entered;
            // returning null leaves the base message with no extra part.
            double? icebergQuantity = OrderSettingsExtensions.GetIcebergQuantity(parameters.AdditionalParameters);
            if (!icebergQuantity.HasValue)
                return null;

            // The iceberg quantity uses the same lots-or-units display choice as the rest of the
            // dialog.
            return Strings.IcebergConfirmPrefix() + parameters.Symbol.FormatQuantity(icebergQuantity.Value, formatSettings.DisplayQuantityInLots, false);
        }
    }

    /// <summary>
    /// Market type that adds a comment option and builds its own confirmation text, which can show
    /// a total amount instead of a quantity.
    /// </summary>
    class BinanceMarketOrderType : MarketOrderType
    {
        private readonly BinanceTradingVendor vendor;

        public BinanceMarketOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
            this.vendor = vendor;
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            return base.GetOrderSettings(parameters, formatSettings).AddCommentOption(100);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            var result = base.ValidateOrderRequestParameters(parameters);
            if (result.State != ValidateState.Valid)
                return result;

            result = OrderValidator.ValidateComment(this, parameters, vendor.Settings.CommentPattern, vendor.Settings.CommentAllowedChars);
            if (result.State != ValidateState.Valid)
                return result;

            return ValidateResult.Valid;
        }

        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, Utils.FormatSettings formatSettings)
        {
            string timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);
            // When the user chose the total quantity definition, the amount shown is Total in the
            // quoting currency; otherwise Quantity is formatted. If the symbol has no quoting
            // currency, the null result interpolates as an empty string.
            string quantity = placeRequest.QuantityDefinitionSettingName == Strings.TotalQuantityDefinitionName()
                ? placeRequest.Symbol.QuotingCurrency?.FormatWithCurrency(placeRequest.Total)
                : placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots, false);

            // The message holds side, type name, time in force, quantity, symbol and the SL/TP
            // part, joined by localized separators.
            string message = $"{placeRequest.Side}{Strings.MessageSeparator()}{Name}{Strings.TimeInForcePrefix()}{timeInForce}{Strings.TimeInForceSuffix()}{quantity}{Strings.MessageSeparator()}{placeRequest.Symbol}{Strings.MessageSeparator()}{OrderType.GetSLTPComfirmMessage(placeRequest)}";
            // The account suffix is added only when an account is set.
            string accountPart = placeRequest.Account is null
                ? string.Empty
                : $"{Strings.AccountPrefix()}{placeRequest.Account}";

            return message + accountPart;
        }
    }

    /// <summary>
    /// OCO type built on the platform limit type that adds trigger and stop-limit price settings;
    /// unlike its siblings it holds no vendor and has no comment or iceberg option.
    /// </summary>
    class BinanceOcoOrderType : LimitOrderType
    {
        /// <summary>
        /// Id and Name return the same string.
        /// </summary>
        public override string Id => Strings.OcoOrderType();

        public override string Name => Strings.OcoOrderType();

        protected override string PriceText => base.PriceText + Strings.OcoPriceTextSuffix();

        public BinanceOcoOrderType(params TimeInForce[] allowedTimeInForces) : base(allowedTimeInForces)
        {
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings);

            // Fallback defaults used when there is no symbol or no variable tick matches the
            // price: price 0, tick 0.00001 and 5 decimal places.
            double price = 0d;
            double tickSize = 1e-05;
            int precision = 5;
            Symbol symbol = parameters.Symbol;
            bool enabled = true;

            if (symbol is not null)
            {
                if (parameters.Type == RequestType.PlaceOrder)
                {
                    // A new order starts from the opposite side of the book, Ask for a buy and Bid
                    // for a sell, with the quote passed through ProcessNaN using 0 as the
                    // fallback.
                    price = parameters.Side == Side.Buy ? symbol.Ask : symbol.Bid;
                    price = Utils.CoreMath.ProcessNaN(price, 0d);
                }
                else if (parameters.Type == RequestType.ModifyOrder)
                {
                    // A modification starts from the order's current price, and both fields are
                    // disabled unless the modify-order rule reports Allowed for this account,
                    // symbol and type.
                    price = parameters.Price;
                    enabled = Core.Instance.RulesManager.IsAllowed(Strings.ModifyOrderRuleName(), parameters.Account, parameters.Symbol, this).Status == TradingOperationStatus.Allowed;
                }

                // Tick size and precision come from the variable tick that applies at the chosen
                // price, so both fields step by that tick; a new order with no quote looks up the
                // tick at price 0.
                VariableTick variableTick = symbol.FindVariableTick(price);
                if (variableTick is not null)
                {
                    tickSize = variableTick.TickSize;
                    precision = variableTick.Precision;
                }
            }

            // Both added fields share the same starting price, limits and step: the minimum is one
            // tick and the maximum is int.MaxValue.
            result.Add(new SettingItemDouble(Strings.TriggerPriceSettingName(), price, 0)
            {
                Text = loc._(Strings.TriggerPriceTextKey(), null, Strings.LocalizationContext()),
                SortIndex = 100,
                Minimum = tickSize,
                Maximum = int.MaxValue,
                Increment = tickSize,
                DecimalPlaces = precision,
                Enabled = enabled
            });

            result.Add(new SettingItemDouble(Strings.StopLimitPriceSettingName(), price, 0)
            {
                Text = loc._(Strings.StopLimitPriceTextKey(), null, Strings.LocalizationContext()),
                SortIndex = 150,
                Minimum = tickSize,
                Maximum = int.MaxValue,
                Increment = tickSize,
                DecimalPlaces = precision,
                Enabled = enabled
            });

            return result;
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            // Replaces the base validation: only the limit price and the trigger price are
            // checked, each must be above zero, and the price is reported before the trigger.
            double price = parameters.Price;
            double triggerPrice = parameters.TriggerPrice;

            if (price <= 0d)
                return ValidateResult.NotValid(loc._(Strings.InvalidPriceMessageKey(), null, Strings.LocalizationContext()));

            if (triggerPrice <= 0d)
                return ValidateResult.NotValid(loc._(Strings.InvalidTriggerPriceMessageKey(), null, Strings.LocalizationContext()));

            return ValidateResult.Valid;
        }

        protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, Utils.FormatSettings formatSettings)
        {
            string timeInForce = placeRequest.TimeInForce.Format(placeRequest.ExpirationTime);
            string quantity = placeRequest.Symbol.FormatQuantity(placeRequest.Quantity, formatSettings.DisplayQuantityInLots, false);
            string price = placeRequest.Symbol.FormatPrice(placeRequest.Price);
            string triggerPrice = placeRequest.Symbol.FormatPrice(placeRequest.TriggerPrice);
            // The stop-limit price is read back from the additional parameters by setting name;
            // the cast unboxes Value, so it must hold a double.
            string stopLimitPrice = placeRequest.Symbol.FormatPrice((double)placeRequest.AdditionalParameters.GetItemByPath(new[] { Strings.StopLimitPriceSettingName() }).Value);

            // After a separator, the three prices follow in limit, trigger, stop-limit order, each
            // preceded by its localized label.
            return $"{placeRequest.Side}{Strings.MessageSeparator()}{Name}{Strings.TimeInForcePrefix()}{timeInForce}{Strings.TimeInForceSuffix()}{quantity}{Strings.MessageSeparator()}{placeRequest.Symbol}{Strings.OcoPricesSeparator()}{Strings.LimitPriceLabel()}{price}{Strings.TriggerPriceLabel()}{triggerPrice}{Strings.StopLimitPriceLabel()}{stopLimitPrice}";
        }
    }

    /// <summary>
    /// Stop-limit type that appends the comment option and validates the comment after the base
    /// checks, returning the first failure.
    /// </summary>
    class BinanceStopLimitOrderType : StopLimitOrderType
    {
        private readonly BinanceTradingVendor vendor;

        public BinanceStopLimitOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
            this.vendor = vendor;
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            return base.GetOrderSettings(parameters, formatSettings).AddCommentOption(100);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            var result = base.ValidateOrderRequestParameters(parameters);
            if (result.State != ValidateState.Valid)
                return result;

            result = OrderValidator.ValidateComment(this, parameters, vendor.Settings.CommentPattern, vendor.Settings.CommentAllowedChars);
            if (result.State != ValidateState.Valid)
                return result;

            return ValidateResult.Valid;
        }
    }
}
