/*
 * Builds the three cancellation settings on a Welteno order form and later copies the user's
 * choice onto the outgoing OrderParams. GetOrderSettings offers a selector (None, Cancel after,
 * Cancel at), a seconds field and a date-time field, and each field is visible only while its
 * matching choice is selected. FillTouchedOrderParameters reads those items back by their names,
 * so the names must stay identical in both methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor.OrderTypes
{
    internal static class OrderSettingForWeltenoCancelAfter
    {

        #region Public Constants

        public const string SETTING_ITEM_NAME_CANCELLING_TYPE = "Cancelling type";
        public const string SETTING_ITEM_NAME_CANCEL_AT = "Cancel at";
        public const string SETTING_ITEM_NAME_CANCEL_AT_TIME = "Cancel at time";

        #endregion Public Constants

        #region Public Methods

        internal static IList<SettingItem> GetOrderSettings()
        {
            var settings = new List<SettingItem>();

            // Each item's position must equal its enum value, because the visibility relations
            // below index this list by the enum. For example, CancelAfter is 1, so selectorList[1]
            // is the "Cancel after" item.
            var selectorList = new List<SelectItem>()
            {
                new SelectItem("None", (int)OrderSettingForWeltenoCancellingType.None),
                new SelectItem("Cancel after", (int)OrderSettingForWeltenoCancellingType.CancelAfter),
                new SelectItem(SETTING_ITEM_NAME_CANCEL_AT, (int)OrderSettingForWeltenoCancellingType.CancelAt),
            };

            // The selector defaults to the first item, None, so neither cancellation field is
            // visible until the user picks a choice.
            settings.Add(new SettingItemSelectorLocalized(SETTING_ITEM_NAME_CANCELLING_TYPE, selectorList.First(), selectorList, 50)
            {
                Text = TradingPlatform.BusinessLayer.loc._(SETTING_ITEM_NAME_CANCELLING_TYPE)
            });

            settings.Add(
                new SettingItemInteger("CancelAfter", 0) 
                {
                    Text = TradingPlatform.BusinessLayer.loc._("Seconds"),
                    SortIndex = 60, 
                    Minimum = 1,
                    Relation = new SettingItemRelationVisibility(SETTING_ITEM_NAME_CANCELLING_TYPE, selectorList[(int)OrderSettingForWeltenoCancellingType.CancelAfter])
                });

            settings.Add(
                new SettingItemDateTime(SETTING_ITEM_NAME_CANCEL_AT_TIME) 
                {
                    Text = TradingPlatform.BusinessLayer.loc._("Time"),
                    SortIndex = 70,
                    Relation = new SettingItemRelationVisibility(SETTING_ITEM_NAME_CANCELLING_TYPE, selectorList[(int)OrderSettingForWeltenoCancellingType.CancelAt])
                });

            return settings;
        }

        internal static void FillTouchedOrderParameters(OrderRequestParameters parameters, OrderParams orderParameters)
        {
            // If the selector is missing or holds no SelectItem, the three flags keep whatever
            // values orderParameters already had.
            if (parameters.AdditionalParameters.GetItemByPath(SETTING_ITEM_NAME_CANCELLING_TYPE) is SettingItemSelectorLocalized selectedCancellationTypeSetting)
            {
                if (selectedCancellationTypeSetting.Value is SelectItem selectedCancellationSetting)
                {
                    // The item's Value is the boxed enum number. Choosing "Cancel at" (2) sets
                    // CancelSsboeFlag and CancelUsecsFlag and clears CancelAfterFlag.
                    orderParameters.CancelAfterFlag = (int)selectedCancellationSetting.Value == (int)OrderSettingForWeltenoCancellingType.CancelAfter;
                    orderParameters.CancelSsboeFlag = (int)selectedCancellationSetting.Value == (int)OrderSettingForWeltenoCancellingType.CancelAt;
                    orderParameters.CancelUsecsFlag = (int)selectedCancellationSetting.Value == (int)OrderSettingForWeltenoCancellingType.CancelAt;
                }
            }

            if (orderParameters.CancelAfterFlag)
            {
                if (parameters.AdditionalParameters.GetItemByPath("CancelAfter") is SettingItemInteger cancelSettingValue)
                {
                    orderParameters.CancelAfter = (int)cancelSettingValue.Value;
                }
            }

            // Only CancelSsboeFlag is tested, but CancelUsecsFlag is always set alongside it, so
            // both values are written under the same condition.
            if (orderParameters .CancelSsboeFlag)
            {
                if (parameters.AdditionalParameters.GetItemByPath(SETTING_ITEM_NAME_CANCEL_AT_TIME) is SettingItemDateTime timeSetting)
                {
                    // DateTimeOffset applies the local time-zone offset unless the DateTime's Kind
                    // is Utc, so ToUnixTimeSeconds gives the UTC instant in whole seconds, which
                    // is then narrowed to int.
                    orderParameters.CancelSsboe = (int)new DateTimeOffset((DateTime)timeSetting.Value).ToUnixTimeSeconds();
                    orderParameters.CancelUsecs = (int)((DateTime)timeSetting.Value).Microseconds();
                }
            }
        }
        #endregion Public Methods
        /// <summary>
        /// The numbering starts at 0 and follows the selector list order, which the index lookups
        /// in GetOrderSettings rely on.
        /// </summary>
        public enum OrderSettingForWeltenoCancellingType
        {
            None = 0, CancelAfter, CancelAt
        }
    }
}
