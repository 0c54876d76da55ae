/*
 * Stop-limit order type, offered for all usages, that adds time-in-force and working-type values
 * to the settings form, lists both in the confirmation text and validates requests in three
 * ordered stages. New orders default to GTC with the market working-type title, while modify
 * requests take both values from AdditionalParameters. Validation returns the first failing result
 * among the base checks, the time-in-force check and the comment pattern from the vendor's
 * Settings.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BinanceVendor
{
    internal class BnStopLimitOrderType : StopLimitOrderType
    {
        private readonly BnVendor vendor;

        public BnStopLimitOrderType(BnVendor vendor, params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
            this.vendor = vendor;

            base.Usage = OrderTypeUsage.All;
            SLTPPriceMeasurement = PriceMeasurement.Offset;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);

            BnTimeInForce timeInForce = BnTimeInForce.GTC;
            // The default working type is the resource text for market, kept as a string rather
            // than an enum value.
            string workingType = Resources.TitleMarket;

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

        protected override string GetAdditionalPartConfirmMessage(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            BnTimeInForce timeInForce = Convert.GetOrderType(parameters.AdditionalParameters);
            string workingType = Convert.GetWorkingType(parameters.AdditionalParameters);

            // The working type is listed first, so the text reads working type, separator, then
            // the time-in-force title with its description.
            List<string> parts = new List<string>()
                { workingType, Resources.TitleTimeInForce + timeInForce.GetDescription() };

            return string.Join(Resources.SeparatorAdditInfo, parts);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult result = base.ValidateOrderRequestParameters(parameters);

            if (result.State != ValidateState.Success)
            {
                return result;
            }

            // Runs only after the base validation succeeded; each stage short-circuits, so later
            // checks never see a request an earlier one rejected.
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
