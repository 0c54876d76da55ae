/*
 * Builds the account message for a margin account by taking the message the base factory produces
 * and appending margin-specific additional info items to it. It adds a hidden marker item and then
 * four visible numeric items in the margin group, each read from the cached account info in the
 * context. The three BTC totals are shown in the BTC asset format, and the margin level is shown
 * as a plain rounded number.
 */
using System;
using BinanceVendor.Accounts;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor.Margin
{
    internal class MarginAccountMessageFactory : AccountMessageFactory
    {
        public override MessageAccount Create(AccountMessageContext context)
        {
            // The base message is built first, so the margin items are appended after whatever
            // items the base factory already put in the list.
            MessageAccount message = base.Create(context);

            // The marker carries only an Id and is hidden, so it tags the message without showing
            // any value.
            message.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = VendorStrings.MarginAccountMarkerId(),
                Hidden = true
            });

            // SortIndex values 10, 20, 30 and 40 set the display order of the four visible items
            // within the margin group.
            message.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = VendorStrings.TotalAssetOfBtcId(),
                DataType = ComparingType.Double,
                FormatingType = AdditionalInfoItemFormatingType.Asset,
                CustomAssetID = VendorStrings.BtcAssetId(),
                GroupInfo = VendorStrings.MarginGroup(),
                NameKey = loc.key(VendorStrings.TotalAssetOfBtcName()),
                SortIndex = 10,
                Value = (double)context.Cache.AccountInfo.TotalAssetOfBtc
            });

            message.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = VendorStrings.TotalLiabilityOfBtcId(),
                DataType = ComparingType.Double,
                FormatingType = AdditionalInfoItemFormatingType.Asset,
                CustomAssetID = VendorStrings.BtcAssetId(),
                GroupInfo = VendorStrings.MarginGroup(),
                NameKey = loc.key(VendorStrings.TotalLiabilityOfBtcName()),
                SortIndex = 20,
                Value = (double)context.Cache.AccountInfo.TotalLiabilityOfBtc
            });

            message.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = VendorStrings.TotalNetAssetOfBtcId(),
                DataType = ComparingType.Double,
                FormatingType = AdditionalInfoItemFormatingType.Asset,
                CustomAssetID = VendorStrings.BtcAssetId(),
                GroupInfo = VendorStrings.MarginGroup(),
                NameKey = loc.key(VendorStrings.TotalNetAssetOfBtcName()),
                SortIndex = 30,
                Value = (double)context.Cache.AccountInfo.TotalNetAssetOfBtc
            });

            // The margin level gets no asset formatting and is rounded to three decimals before
            // the cast, so 1.23456 becomes 1.235.
            message.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = VendorStrings.MarginLevelId(),
                DataType = ComparingType.Double,
                GroupInfo = VendorStrings.MarginGroup(),
                NameKey = loc.key(VendorStrings.MarginLevelName()),
                SortIndex = 40,
                Value = (double)Math.Round(context.Cache.AccountInfo.MarginLevel, 3)
            });

            return message;
        }
    }
}
