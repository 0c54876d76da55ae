/*
 * Builds the extra order-entry settings shown for Bybit order types on the trading platform. Each
 * order type class first takes the list from its platform base class. It then branches on the
 * symbol type and on whether the request modifies an existing order, and appends items through the
 * static helper. Each helper call adds its item at a fixed sort index. The stop-loss, take-profit
 * and trailing-profit types take no extra settings; they allow only GTC and are marked as close
 * orders.
 */
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

using BybitV5API.API;
using BybitV5Vendor;

namespace BybitV5Trading {
    /// <summary>
    /// Every Add method appends to the caller's list and returns nothing. AddTrailingActivePrice
    /// adds two items and the others add one each. Sort indices 1000, 1050, 1100 and 1200 decide
    /// their order next to the base settings.
    /// </summary>
    internal static class OrderSettingsHelper {

        internal const string PostOnly = "Post-Only";
        internal const string ReduceOnly = "Reduce-Only";
        internal const string Comment = "Comment";
        internal const string MarginOrder = "Margin order";
        internal const string TriggerPrice = "Trigger price";
        internal const string UseTrailingActivePrice = "Use trailing active price";
        internal const string TrailingActivePrice = "Trailing active price";
        internal const string SlTriggerPrice = "SL trigger price";
        internal const string TpTriggerPrice = "TP trigger price";
        internal const string LimitMaker = "Limit maker";

        /// <summary>
        /// With no variable tick for the price, the field steps by 1 with zero decimals. The price
        /// defaults to the symbol's last price when none is passed. For example, a tick of 0.5
        /// makes the field step by 0.5.
        /// </summary>
        internal static void AddTrailingActivePrice(IList<SettingItem> settings, OrderRequestParameters parameters, bool useActivePrice = false, double? activePrice = null) {
            var tickSize = 1d;
            var precision = 0;
            var price = activePrice ?? parameters.Symbol.Last;
            var variableTick = parameters.Symbol.FindVariableTick(price);
            if (null != variableTick) {
                tickSize = variableTick.TickSize;
                // When the tick gives no precision, it is derived from the tick size itself.
                precision = variableTick.Precision ?? CoreMath.GetValuePrecision((decimal)tickSize);
            }
            // The checkbox must use the same call as the relation below, so that the price field's
            // visibility follows it.
            settings.Add(new SettingItemBoolean(a.k.냿(), useActivePrice));

            // The price field shows only while the checkbox is true. It accepts any value from
            // zero up and sorts last at 1200.
            settings.Add(new SettingItemDouble(a.k.낫(), price, 1200) { Minimum = 0, Maximum = double.MaxValue, Increment = tickSize, DecimalPlaces = precision, Relation = new SettingItemRelationVisibility(a.k.냿(), true) });
        }

        internal static void AddReduceOnly(IList<SettingItem> settings, bool value = false) => settings.Add(new SettingItemBoolean(a.k.넊(), value, 1000));

        internal static void AddPostOnly(IList<SettingItem> settings, bool value = false) => settings.Add(new SettingItemBoolean(a.k.냃(), value, 1050));


        /// <summary>
        /// The default selection is built from the integer value of triggerType. The visibility
        /// relation uses the same call as AddReduceOnly's checkbox, with the value false.
        /// </summary>
        internal static void AddSlTriggerPrice(IList<SettingItem> settings, BybitTpSlTriggerType triggerType = BybitTpSlTriggerType.LastPrice) {
            settings.Add(new SettingItemSelectorLocalized(a.k.냒(), new SelectItem(a.k.넇(), (int)triggerType), new List<SelectItem> {
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.냾(), null, a.k.낖()), (int) BybitTpSlTriggerType.LastPrice),
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.넃(), null, a.k.낖()), (int) BybitTpSlTriggerType.MarkPrice),
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.냔(), null, a.k.낖()), (int) BybitTpSlTriggerType.IndexPrice)
            }, 1100) { Relation = new SettingItemRelationVisibility(a.k.넊(), false) });
        }

        internal static void AddTpTriggerPrice(IList<SettingItem> settings, BybitTpSlTriggerType triggerType = BybitTpSlTriggerType.LastPrice) {
            settings.Add(new SettingItemSelectorLocalized(a.k.냦(), new SelectItem(a.k.넇(), (int)triggerType), new List<SelectItem> {
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.냾(), null, a.k.낖()), (int) BybitTpSlTriggerType.LastPrice),
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.넃(), null, a.k.낖()), (int) BybitTpSlTriggerType.MarkPrice),
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.냔(), null, a.k.낖()), (int) BybitTpSlTriggerType.IndexPrice)
            }, 1100) { Relation = new SettingItemRelationVisibility(a.k.넊(), false) });
        }


        /// <summary>
        /// This selector matches the SL and TP ones but has no visibility relation.
        /// </summary>
        internal static void AddTriggerPrice(IList<SettingItem> settings, BybitTpSlTriggerType triggerType = BybitTpSlTriggerType.LastPrice) {
            settings.Add(new SettingItemSelectorLocalized(a.k.냳(), new SelectItem(a.k.넇(), (int)triggerType), new List<SelectItem> {
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.냾(), null, a.k.낖()), (int) BybitTpSlTriggerType.LastPrice),
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.넃(), null, a.k.낖()), (int) BybitTpSlTriggerType.MarkPrice),
                new SelectItem(TradingPlatform.BusinessLayer.loc._(a.k.냔(), null, a.k.낖()), (int) BybitTpSlTriggerType.IndexPrice)
            }, 1100));
        }

        internal static void AddLimitMaker(IList<SettingItem> settings, bool value = false) => settings.Add(new SettingItemBoolean(a.k.넋(), value, 1100));


        /// <summary>
        /// A null value becomes an empty string. The sort index defaults to 0 unless the caller
        /// passes one.
        /// </summary>
        internal static void AddComment(IList<SettingItem> settings, string value = null, int sortIndex = 0) {
            settings.Add(new SettingItemString(a.k.냍(), value ?? string.Empty, sortIndex) { Text = TradingPlatform.BusinessLayer.loc._(a.k.냉(), null, a.k.낖()) });
        }

        internal static void AddMarginOrder(IList<SettingItem> settings, bool value = false) => settings.Add(new SettingItemBoolean(a.k.냰(), value, 1100));
    }






    internal class BybitStopLimitOrderType : StopLimitOrderType {
        public override string Id => a.k.낢();
        /// <summary>
        /// Stop-loss and take-profit prices attached to this order are measured as offsets.
        /// </summary>
        public BybitStopLimitOrderType(params TimeInForce[] timeInForces) : base(timeInForces) => SLTPPriceMeasurement = PriceMeasurement.Offset;

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings) {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            // Any request type other than ModifyOrder counts as a new order.
            var isNewOrder = RequestType.ModifyOrder != parameters.Type;
            // The crypto branch adds its items on both new and modify requests.
            switch (parameters.Symbol.SymbolType) {
                case SymbolType.Crypto:
                    OrderSettingsHelper.AddPostOnly(settings);
                    // The margin option appears only for accounts that IsNotRegularApiKeyAccount
                    // accepts.
                    if (BybitV5Extensions.IsNotRegularApiKeyAccount(parameters.Account))
                        OrderSettingsHelper.AddMarginOrder(settings);
                    OrderSettingsHelper.AddComment(settings);
                    break;
                case SymbolType.CFD:
                case SymbolType.Swap:

                    // The trigger price is offered only when placing an order. The SL and TP
                    // trigger selectors appear in both cases, and a modify request stops after
                    // them.
                    if (isNewOrder)
                        OrderSettingsHelper.AddTriggerPrice(settings);

                    OrderSettingsHelper.AddSlTriggerPrice(settings);
                    OrderSettingsHelper.AddTpTriggerPrice(settings);
                    if (!isNewOrder)
                        break;

                    OrderSettingsHelper.AddPostOnly(settings);
                    OrderSettingsHelper.AddReduceOnly(settings);
                    OrderSettingsHelper.AddComment(settings);
                    break;
                // Other symbol types get only the comment field, and only on new orders.
                default:
                    if (isNewOrder)
                        OrderSettingsHelper.AddComment(settings);
                    break;
            }

            return settings;
        }
    }

    /// <summary>
    /// Id and Name come from the same call. The order is GTC-only and is used to close a position.
    /// </summary>
    internal class BybitStopLossOrderType : StopOrderType {
        public override string Id => a.k.낡();
        public override string Name => a.k.낡();

        public const string StopLoss = "Stop loss";
        public BybitStopLossOrderType() : base(TimeInForce.GTC) => Usage = OrderTypeUsage.CloseOrder;
    }

    internal class BybitStopOrderType : StopOrderType {
        public override string Id => a.k.낲();
        /// <summary>
        /// As with the stop-limit type, attached SL and TP prices are offsets.
        /// </summary>
        public BybitStopOrderType(params TimeInForce[] timeInForces) : base(timeInForces) => SLTPPriceMeasurement = PriceMeasurement.Offset;
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings) {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            var isNewOrder = RequestType.ModifyOrder != parameters.Type;

            // Only CFD and Swap symbols get trigger selectors here. Other types skip the switch
            // with nothing added.
            switch (parameters.Symbol.SymbolType) {
                case SymbolType.CFD:
                case SymbolType.Swap:

                    if (isNewOrder)
                        OrderSettingsHelper.AddTriggerPrice(settings);

                    OrderSettingsHelper.AddSlTriggerPrice(settings);
                    OrderSettingsHelper.AddTpTriggerPrice(settings);
                    // Reduce-only is added only for new CFD or Swap orders.
                    if (isNewOrder)
                        OrderSettingsHelper.AddReduceOnly(settings);
                    break;
            }

            // A modify request returns here, so the margin and comment items appear only on new
            // orders.
            if (!isNewOrder)
                return settings;

            // For a new order, the margin option needs both a crypto symbol and an account that
            // passes IsNotRegularApiKeyAccount.
            if (SymbolType.Crypto == parameters.Symbol.SymbolType && BybitV5Extensions.IsNotRegularApiKeyAccount(parameters.Account))
                OrderSettingsHelper.AddMarginOrder(settings);

            OrderSettingsHelper.AddComment(settings);

            return settings;
        }
    }

    /// <summary>
    /// This is a GTC-only limit type used to close a position, with Id and Name taken from one
    /// call.
    /// </summary>
    internal class BybitTakeProfitOrderType : LimitOrderType {
        public override string Id => a.k.넑();
        public override string Name => a.k.넑();

        public const string TakeProfit = "Take profit";
        public BybitTakeProfitOrderType() : base(TimeInForce.GTC) => Usage = OrderTypeUsage.CloseOrder;
    }

    /// <summary>
    /// This is a GTC-only trailing-stop type used to close a position.
    /// </summary>
    internal class BybitTrailingProfitOrderType : TrailingStopOrderType {
        public override string Id => a.k.났();
        public override string Name => a.k.났();
        public const string TrailingProfit = "Trailing profit";
        public BybitTrailingProfitOrderType() : base(TimeInForce.GTC) => Usage = OrderTypeUsage.CloseOrder;
    }

    internal class BybitTrailingStopOrderType : TrailingStopOrderType {
        public override string Id => a.k.낵();
        public BybitTrailingStopOrderType(params TimeInForce[] timeInForces) : base(timeInForces) { }
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings) {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            // Only CFD and Swap symbols get the trailing active price. It starts unchecked and
            // defaults to the symbol's last price.
            switch (parameters.Symbol.SymbolType) {
                case SymbolType.CFD:
                case SymbolType.Swap:
                    OrderSettingsHelper.AddTrailingActivePrice(settings, parameters);
                    break;
            }

            return settings;
        }
    }
}
