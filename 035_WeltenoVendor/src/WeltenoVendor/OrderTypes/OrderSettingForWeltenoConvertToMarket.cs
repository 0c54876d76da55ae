/*
 * Adds one "MKT on reject" checkbox, off by default, to the Welteno order form. When it is ticked,
 * ToMarketOnReject is set to "yes" on the outgoing OrderParams.
 */
using System.Collections.Generic;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor.OrderTypes
{
    internal static class OrderSettingForWeltenoConvertToMarket
    {

        #region Public Methods

        internal static IList<SettingItem> GetOrderSettings()
        {
            var settings = new List<SettingItem>();

            settings.Add(new SettingItemBoolean("ToMarketOnReject", false)
            {
                Text = TradingPlatform.BusinessLayer.loc._("MKT on reject"),
                SortIndex = 30,
            });

            return settings;
        }

        internal static void FillTouchedOrderParameters(OrderRequestParameters parameters, OrderParams orderParameters)
        {
            // When the item is missing or unticked, the field is left unchanged rather than
            // cleared.
            if (parameters.AdditionalParameters.GetItemByPath("ToMarketOnReject") is SettingItemBoolean item && (bool)item.Value)
            {
                orderParameters.ToMarketOnReject = "yes";
            }
        }
        #endregion Public Methods
    }
}
