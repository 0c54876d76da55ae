using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor.OrderTypes
{
    /// <summary>
    /// Represents a limit if touched order for Welteno
    /// </summary>
    internal class WeltenoLimitIfTouchedOrderType : LimitIfTouchedOrderType
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="WeltenoLimitIfTouchedOrderType"/> class
        /// </summary>
        /// <param name="allowedTimeInForce">Allowed time in force list</param>
        public WeltenoLimitIfTouchedOrderType(params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
        }

        #endregion Constructors

        #region Public Methods

        /// <summary>
        /// Welteno settings are appended after the base settings; their SortIndex values of 10 to
        /// 70 decide the display order.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings);
            result.AddRange(OrderSettingForWeltenoTouchOrderTypes.GetOrderSettings());
            result.AddRange(OrderSettingForWeltenoConvertToMarket.GetOrderSettings());
            result.AddRange(OrderSettingForWeltenoCancelAfter.GetOrderSettings());
            return result;
        }

        /// <summary>
        /// Base validation runs first, and the bracket check runs only when it passes.
        /// </summary>
        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            var result = base.ValidateOrderRequestParameters(parameters);
            if (result.State == ValidateState.NotValid)
                return result;

            result = WeltenoBracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return result;
        }
        #endregion Public Methods
    }
}
