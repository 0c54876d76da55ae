namespace GateIOVendor.API.Spot
{
    using System.Collections.Generic;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;

    /// <summary>
    /// Represents logic for Limit order type.
    /// </summary>
    /// <seealso cref="TradingPlatform.BusinessLayer.LimitOrderType" />
    internal class GateIOLimitOrderType : LimitOrderType
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="GateIOLimitOrderType"/> class.
        /// </summary>
        public GateIOLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        /// <summary>
        /// Returns orders settings collection corresponding to this order 
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);

            return orderSettings;
        }
    }

    /// <summary>
    /// Represents logic for market order type.
    /// </summary>
    /// <seealso cref="TradingPlatform.BusinessLayer.MarketOrderType" />
    internal class GateIOMarketOrderType : MarketOrderType
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="GateIOMarketOrderType"/> class.
        /// </summary>
        public GateIOMarketOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        /// <summary>
        /// Returns orders settings collection corresponding to this order 
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> orderSettings = base.GetOrderSettings(parameters, formatSettings);

            return orderSettings;
        }
    }
}
