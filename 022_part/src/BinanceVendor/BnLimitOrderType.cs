/*
 * Limit order type that adds post-only and time-in-force values to the settings form, builds an
 * extra confirmation fragment from them and validates requests in three stages. GetOrderSettings
 * starts from the base settings. Only when an order is being modified does it carry the post-only
 * flag and time in force over from AdditionalParameters; new orders get false and GTC. The
 * confirmation fragment and the validation read the same AdditionalParameters, and validation also
 * uses the comment rules in the vendor's Settings.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BinanceVendor
{
    internal class BnLimitOrderType : LimitOrderType
    {
        /// <summary>
        /// Held only to reach the vendor's comment pattern and allowed characters during
        /// validation.
        /// </summary>
        private readonly BnVendor vendor;

        public BnLimitOrderType(BnVendor vendor, params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
            this.vendor = vendor;
            base.Usage = OrderTypeUsage.Order;
            SLTPPriceMeasurement = PriceMeasurement.Offset;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);

            bool isPostOnly = false;
            BnTimeInForce timeInForce = BnTimeInForce.GTC;

            // Only modify requests reuse the order's stored choices, so a new order always opens
            // with post-only off and GTC.
            if (parameters.Type == RequestType.ModifyOrder)
            {
                isPostOnly = Convert.IsUsePostOnlyOrder(parameters.AdditionalParameters);
                timeInForce = Convert.GetOrderType(parameters.AdditionalParameters);
            }

            Convert.AddOrUpdateItem(settings, 110, isPostOnly);
            Convert.AddOrUpdateItem(settings, 120, timeInForce);
            Convert.RemoveTimeInForce(settings, 200);
            return settings;
        }

        protected override string GetAdditionalPartConfirmMessage(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            bool isPostOnly = Convert.IsUsePostOnlyOrder(parameters.AdditionalParameters);
            BnTimeInForce timeInForce = Convert.GetOrderType(parameters.AdditionalParameters);

            // Time in force always comes first, and post-only is appended only when set, so a
            // request without post-only yields a single part and no separator.
            List<string> parts = new List<string>()
                { Resources.TitleTimeInForce + timeInForce.GetDescription() };

            if (isPostOnly)
            {
                parts.Add(Resources.TitlePostOnly);
            }

            return string.Join(Resources.SeparatorAdditInfo, parts);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult result = base.ValidateOrderRequestParameters(parameters);

            // Each stage returns early on the first non-success result, so the time-in-force and
            // comment checks run only on requests the base accepted.
            if (result.State != ValidateState.Success)
            {
                return result;
            }

            result = ParameterValidator.ValidateTimeInForceOnlyBases(this, parameters);
            if (result.State != ValidateState.Success)
            {
                return result;
            }

            return ParameterValidator.ValidateCommentPattern(this, parameters, vendor.Settings.CommentPattern,
                vendor.Settings.CommentAllowedChars);
        }
    }
}
