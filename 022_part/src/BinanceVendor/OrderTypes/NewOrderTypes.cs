/*
 * Each order type here takes its parent's settings, adds a post-only option and, for new orders
 * only, a status item, leaving validation and confirmation to the parent. The post-only option is
 * added in every case but made invisible when modifying an existing order, so the list keeps the
 * item while the user cannot change it. The six classes differ only in their base type, and all
 * but the OCO variant pass the vendor through to their parent's constructor.
 */
namespace BinanceVendor.OrderTypes
{
    using BinanceVendor.Common;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Trailing stop-limit with post-only and status; the parent's trailing delta option, when
    /// present, is kept as is.
    /// </summary>
    class TrailingStopLimitWithStatusOrderType : TrailingStopLimitOrderType
    {
        public TrailingStopLimitWithStatusOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(vendor, allowedTimeInForce)
        {
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            // Post-only is attached after the parent's items, including any trailing delta, and is
            // hidden rather than left out during modification.
            var result = base.GetOrderSettings(parameters, formatSettings).AddPostOnlyOption(-10, (parameters.Type == RequestType.ModifyOrder) ? VisibilityMode.Invisible : VisibilityMode.Visible);

            // Status is offered only when placing an order, not when modifying one.
            if (parameters.Type != RequestType.ModifyOrder)
                result.AddStatus(-1);

            return result;
        }
    }

    /// <summary>
    /// Secondary limit variant that inherits the iceberg and comment options through its parent.
    /// </summary>
    class SecondaryLimitWithStatusOrderType : SecondaryLimitOrderType
    {
        public SecondaryLimitWithStatusOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(vendor, allowedTimeInForce)
        {
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings).AddPostOnlyOption(-10, (parameters.Type == RequestType.ModifyOrder) ? VisibilityMode.Invisible : VisibilityMode.Visible);

            if (parameters.Type != RequestType.ModifyOrder)
                result.AddStatus(-1);

            return result;
        }
    }

    /// <summary>
    /// Limit variant where post-only and status follow the base iceberg and comment options.
    /// </summary>
    class LimitWithStatusOrderType : BinanceLimitOrderType
    {
        public LimitWithStatusOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(vendor, allowedTimeInForce)
        {
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings).AddPostOnlyOption(-10, (parameters.Type == RequestType.ModifyOrder) ? VisibilityMode.Invisible : VisibilityMode.Visible);

            if (parameters.Type != RequestType.ModifyOrder)
                result.AddStatus(-1);

            return result;
        }
    }

    /// <summary>
    /// Market variant where the added options follow the comment option.
    /// </summary>
    class MarketWithStatusOrderType : BinanceMarketOrderType
    {
        public MarketWithStatusOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(vendor, allowedTimeInForce)
        {
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings).AddPostOnlyOption(-10, (parameters.Type == RequestType.ModifyOrder) ? VisibilityMode.Invisible : VisibilityMode.Visible);

            if (parameters.Type != RequestType.ModifyOrder)
                result.AddStatus(-1);

            return result;
        }
    }

    /// <summary>
    /// OCO variant that takes no vendor because its parent keeps none.
    /// </summary>
    class OcoWithStatusOrderType : BinanceOcoOrderType
    {
        public OcoWithStatusOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings).AddPostOnlyOption(-10, (parameters.Type == RequestType.ModifyOrder) ? VisibilityMode.Invisible : VisibilityMode.Visible);

            if (parameters.Type != RequestType.ModifyOrder)
                result.AddStatus(-1);

            return result;
        }
    }

    /// <summary>
    /// Stop-limit variant following the same pattern as the others.
    /// </summary>
    class StopLimitWithStatusOrderType : BinanceStopLimitOrderType
    {
        public StopLimitWithStatusOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(vendor, allowedTimeInForce)
        {
        }

        public override System.Collections.Generic.IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings).AddPostOnlyOption(-10, (parameters.Type == RequestType.ModifyOrder) ? VisibilityMode.Invisible : VisibilityMode.Visible);

            if (parameters.Type != RequestType.ModifyOrder)
                result.AddStatus(-1);

            return result;
        }
    }
}
