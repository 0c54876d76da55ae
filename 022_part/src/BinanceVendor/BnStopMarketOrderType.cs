/*
 * Stop-market order type, shown under its own resource name and offered for all usages, with the
 * same settings, confirmation and validation flow as the stop-limit type. New orders start at GTC
 * with the market working-type title, and modify requests read the time in force and working type
 * from AdditionalParameters. The confirmation text joins the working type and the time in force.
 * Validation stops at the first failure among the base checks, the time-in-force check and the
 * comment pattern from the vendor's Settings.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BinanceVendor
{
    internal class BnStopMarketOrderType : StopOrderType
    {
        private readonly BnVendor vendor;

        /// <summary>
        /// Overrides the base stop name, so the type appears with the stop-market resource text.
        /// </summary>
        public override string Name => Resources.BnOrderTypeStopMarket;

        public BnStopMarketOrderType(BnVendor vendor, params TimeInForce[] allowedTimeInForce)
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
            string workingType = Resources.TitleMarket;

            // Reading stored values only on modify keeps an edited order's choices, while a new
            // order always starts from the defaults above.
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

            result = ParameterValidator.ValidateTimeInForceOnlyBases(this, parameters);
            if (result.State != ValidateState.Success)
            {
                return result;
            }

            // The comment pattern and allowed characters are read from the vendor's Settings on
            // each call, not copied at construction.
            return ParameterValidator.ValidateCommentPattern(this, parameters, vendor.Settings.CommentPattern,
                vendor.Settings.CommentAllowedChars);
        }
    }
}
