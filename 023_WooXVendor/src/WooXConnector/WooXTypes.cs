/*
 * Order-type subclasses give the platform's limit, market, stop-limit, stop and trailing-stop
 * types a vendor Id and extra order settings. Each GetOrderSettings override takes the base
 * class's list and appends items through the static WooXOrderSettings helpers, chosen by the
 * symbol type. Post-only is added only for crypto symbols on limit and stop-limit orders.
 * Reduce-only is added for futures, and for trailing stop on any symbol. Hidden with a visible
 * quantity goes on limit and stop-limit, a comment goes on every type except trailing stop, and
 * trailing stop adds a trigger-price pair instead.
 */
namespace WooXConnector
{
    #region Using Directives

    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using WooXConnector.Models;
    using WooXConnector.Localization;
    using WooXVendor.API;

    #endregion

    internal class WooXLimitOrderType : LimitOrderType
    {
        /// <summary>
        /// Time-in-force values go straight to the base type; the override adds none of its own.
        /// </summary>
        public WooXLimitOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {

        }

        /// <summary>The id the trading vendor's PlaceOrder compares.</summary>
        public override string Id => WooXStrings.LimitOrderType();

        /// <summary>
        /// Starts from the base settings and appends to the same list, so the base items come first
        /// and the vendor items follow in call order.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> result = base.GetOrderSettings(parameters, formatSettings);

            // Crypto and Futures are separate equality checks, so a symbol of any other type gets
            // neither post-only nor reduce-only.
            if (parameters.Symbol.SymbolType == SymbolType.Crypto)
                WooXOrderSettings.AddPostOnly(result);

            if (parameters.Symbol.SymbolType == SymbolType.Futures)
                WooXOrderSettings.AddReduceOnly(result);

            // Added regardless of symbol type, with hidden unticked and the visible quantity
            // seeded from the symbol's minimum lot.
            WooXOrderSettings.AddHidden(result, parameters);

            WooXOrderSettings.AddComment(result);

            return result;
        }
    }

    internal class WooXMarketOrderType : MarketOrderType
    {
        public WooXMarketOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {

        }

        /// <summary>The id the trading vendor's PlaceOrder compares.</summary>
        public override string Id => WooXStrings.MarketOrderType();

        /// <summary>
        /// Market orders get no post-only or hidden settings: only reduce-only for futures plus a
        /// comment.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> result = base.GetOrderSettings(parameters, formatSettings);

            if (parameters.Symbol.SymbolType == SymbolType.Futures)
                WooXOrderSettings.AddReduceOnly(result);

            WooXOrderSettings.AddComment(result);

            return result;
        }
    }

    /// <summary>
    /// Provides utility methods for creating and manipulating order setting items within trading order configurations.
    /// </summary>
    internal class WooXOrderSettings
    {
        internal const string COMMENT = "Comment";

        internal const string REDUCE_ONLY = "Reduce-Only";

        internal const string POST_ONLY = "Post-Only";

        internal const string AUTO_CANCEL = "Auto-Cancel";

        internal const string HIDDEN = "Hidden";

        internal const string VISIBLE_QTY = "Visible qty";

        internal const string SET_TRIGGER_PRICE = "Set trigger price";

        internal const string TRIGGER_PRICE = "TriggerPrice";

        internal const string ROOT_ORDER_ID = "RootOrderId";

        /// <summary>
        /// Adds a boolean setting item to the provided collection.
        /// </summary>
        internal static void AddReduceOnly(IList<SettingItem> settings, bool value = false, int sortIndex = 0)
        {
            // Checkbox starts at the given value (unticked by default); its caption is localized
            // within Loc.Group.
            settings.Add(new SettingItemBoolean(Loc.ReduceOnly, value, sortIndex) { Text = TradingPlatform.BusinessLayer.loc._(Loc.ReduceOnlyText, null, Loc.Group) });
        }
        
        /// <summary>
        /// Adds a trigger price group of settings to the provided collection.
        /// </summary>
        internal static void AddTriggerPrice(IList<SettingItem> settings, Symbol symbol, double triggerPrice = double.NaN, int sortIndex = 0)
        {
            // With the default NaN the checkbox starts unticked and the price field is seeded from
            // symbol.Last. Passing 105.5 ticks it and seeds 105.5 instead.
            bool hasTriggerPrice = !triggerPrice.IsNanOrDefault();
            double price = !hasTriggerPrice ? symbol.Last : triggerPrice;

            settings.Add(new SettingItemBoolean(Loc.SetTriggerPrice, hasTriggerPrice, sortIndex) { Text = TradingPlatform.BusinessLayer.loc._(Loc.SetTriggerPrice, null, Loc.Group) });

            // Minimum and step are both one tick, and the decimal places follow the tick size's
            // precision. The relation shows this field only while the SetTriggerPrice checkbox is
            // true.
            settings.Add(new SettingItemDouble(Loc.TriggerPrice, price, sortIndex)
            {
                Text = TradingPlatform.BusinessLayer.loc._(Loc.TriggerPriceText, null, Loc.Group),
                Minimum = symbol.TickSize,
                Increment = symbol.TickSize,
                DecimalPlaces = CoreMath.GetValuePrecision((decimal)symbol.TickSize),
                Relation = new SettingItemRelationVisibility(Loc.SetTriggerPrice, true),
            });
        }

        /// <summary>
        /// Adds a boolean setting item to the provided list for post-only orders.
        /// </summary>
        internal static void AddPostOnly(IList<SettingItem> settings, bool value = false, int sortIndex = 0)
        {
            settings.Add(new SettingItemBoolean(Loc.PostOnly, value, sortIndex) { Text = TradingPlatform.BusinessLayer.loc._(Loc.PostOnlyText, null, Loc.Group) });
        }
        
        /// <summary>
        /// Adds a hidden order flag and the visible quantity setting for the order.
        /// </summary>
        internal static void AddHidden(IList<SettingItem> settings, OrderRequestParameters parameters, bool hidden = false, double visibleQuantity = double.NaN, int sortIndex = 0)
        {
            // NaN means no visible quantity was given, so the field starts at MinLot. For example,
            // MinLot 0.001 seeds 0.001.
            double quantity = double.IsNaN(visibleQuantity) ? parameters.Symbol.MinLot : visibleQuantity;

            // Visible quantity is shown only while the Hidden checkbox is ticked.
            var relation = new SettingItemRelationVisibility(Loc.Hidden, true);
            settings.Add(new SettingItemBoolean(Loc.Hidden, hidden, sortIndex) { Text = TradingPlatform.BusinessLayer.loc._(Loc.Hidden, null, Loc.Group) });

            // Quantity is bounded by MinLot..MaxLot and steps by LotStep, with decimal places
            // taken from LotStep's precision.
            settings.Add(new SettingItemDouble(Loc.VisibleQuantity, quantity, sortIndex)
            {
                Text = TradingPlatform.BusinessLayer.loc._(Loc.VisibleQuantity, null, Loc.Group),
                Minimum = parameters.Symbol.MinLot,
                Maximum = parameters.Symbol.MaxLot,
                Increment = parameters.Symbol.LotStep,
                DecimalPlaces = CoreMath.GetValuePrecision((decimal)parameters.Symbol.LotStep),
                Relation = relation,
            });
        }
        
        /// <summary>
        /// Adds a string setting item to the provided list.
        /// </summary>
        internal static void AddComment(IList<SettingItem> settings, string comment = null, int sortIndex = 0)
        {
            // A null default leaves the comment field empty.
            settings.Add(new SettingItemString(Loc.Comment, comment, sortIndex) { Text = TradingPlatform.BusinessLayer.loc._(Loc.Comment, null, Loc.Group) });
        }
    }

    internal class WooXStopLimitOrderType : StopLimitOrderType
    {
        public WooXStopLimitOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {

        }

        /// <summary>The id the trading vendor's PlaceOrder compares.</summary>
        public override string Id => WooXStrings.StopLimitOrderType();

        /// <summary>
        /// Same additions as the limit type: post-only for crypto, reduce-only for futures, then
        /// hidden and comment.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> result = base.GetOrderSettings(parameters, formatSettings);

            if (parameters.Symbol.SymbolType == SymbolType.Crypto)
                WooXOrderSettings.AddPostOnly(result);

            if (parameters.Symbol.SymbolType == SymbolType.Futures)
                WooXOrderSettings.AddReduceOnly(result);

            WooXOrderSettings.AddHidden(result, parameters);

            WooXOrderSettings.AddComment(result);

            return result;
        }
    }
    
    internal class WooXStopOrderType : StopOrderType
    {
        public WooXStopOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {

        }

        /// <summary>The id the trading vendor's PlaceOrder compares.</summary>
        public override string Id => WooXStrings.StopOrderType();

        /// <summary>
        /// Stop orders get only reduce-only for futures and a comment, with no post-only or hidden
        /// settings.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> result = base.GetOrderSettings(parameters, formatSettings);

            if (parameters.Symbol.SymbolType == SymbolType.Futures)
                WooXOrderSettings.AddReduceOnly(result);

            WooXOrderSettings.AddComment(result);

            return result;
        }
    }

    internal class WooXTrailingStopOrderType : TrailingStopOrderType
    {
        public WooXTrailingStopOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {

        }

        /// <summary>The id the trading vendor's PlaceOrder compares.</summary>
        public override string Id => WooXStrings.TrailingStopOrderType();

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> result = base.GetOrderSettings(parameters, formatSettings);

            // No trigger price is passed, so the checkbox starts unticked and the field is seeded
            // from the symbol's last price.
            WooXOrderSettings.AddTriggerPrice(result, parameters.Symbol);

            // Unlike the other types, reduce-only is added whatever the symbol type, and no
            // comment setting follows.
            WooXOrderSettings.AddReduceOnly(result);

            return result;
        }
    }
    
}
