/*
 * Market order type that always offers GTC in its settings and shows only the time in force as
 * extra confirmation text. Its validation refuses post-only requests before checking the comment
 * against the vendor's pattern.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BinanceVendor
{
    internal class BnMarketOrderType : MarketOrderType
    {
        private readonly BnVendor vendor;

        public BnMarketOrderType(BnVendor vendor, params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
            this.vendor = vendor;
            
            SLTPPriceMeasurement = PriceMeasurement.Offset;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);
            
            // Unlike the limit type there is no modify branch, so GTC is the value passed for
            // every request.
            Convert.AddOrUpdateItem(settings, 100, BnTimeInForce.GTC);
            Convert.RemoveTimeInForce(settings, 200);

            return settings;
        }
        
        protected override string GetAdditionalPartConfirmMessage(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            // The time in force is read from AdditionalParameters rather than assumed to be GTC,
            // so the message reflects what the request carries.
            BnTimeInForce timeInForce = Convert.GetOrderType(parameters.AdditionalParameters);
            
            return Resources.TitleTimeInForce + timeInForce.GetDescription();
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult result = base.ValidateOrderRequestParameters(parameters);

            if (result.State != ValidateState.Success)
            {
                return result;
            }

            // Post-only is checked after the base validation succeeds and before the comment
            // check, so a request failing both reports only the post-only message.
            if (Convert.IsUsePostOnlyOrder(parameters.AdditionalParameters))
            {
                return ValidateResult.NotValid(Resources.MessagePostOnlyNotSupport);
            }
            
            return ParameterValidator.ValidateCommentPattern(this, parameters, vendor.Settings.CommentPattern,
                vendor.Settings.CommentAllowedChars);
        }
    }
}
