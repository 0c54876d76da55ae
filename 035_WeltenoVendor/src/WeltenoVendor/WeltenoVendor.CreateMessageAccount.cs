/*
 * Turns one account record from the trading API into a MessageAccount for the platform, together
 * with the currency asset the account refers to. CreateMessageAccount first pushes an asset named
 * by the account's currency. It then reads the last cached balance for the account id and builds
 * the account. The account carries a flat list of AdditionalInfoItem rows: broker ids, risk
 * limits, user profile fields, session counts, auto-liquidate settings and commission. Risk values
 * come from the record itself. User and session rows come from the shared userProfile field, and
 * the balance from the shared accountBalancesCache, so both must be filled before this runs.
 * Otherwise the rows show defaults.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Builds and returns the account message without pushing it, so the caller decides when it
        /// is sent. The asset message is the only thing this method pushes itself. Every value is
        /// read from accountInfo, from userProfile, or from the balance cache at the moment of the
        /// call. A later change to any of them is not reflected until the method is called again
        /// for the same account. The method reads accountInfo.RmsInfo and
        /// accountInfo.AutoLiquidateInfo with no null check, so both must be present. userProfile,
        /// by contrast, may be null and is guarded at each use.
        /// </summary>
        private MessageAccount CreateMessageAccount(AccountInfo accountInfo)
        {
            // The asset is pushed before the account is built, so the AssetId set below names an
            // asset already sent to the platform. Id and Name are both the raw currency string, so
            // two accounts in the same currency produce identical asset messages, and this runs on
            // every call. MinimumChange is fixed at 0.01 whatever the currency is, so any currency
            // needing another step would have to be handled here.
            PushMessage(new MessageAsset()
            {
                Id = accountInfo.RmsInfo.Currency,
                Name = accountInfo.RmsInfo.Currency,
                MinimumChange = 0.01,
            });
            // Running sort counter for the rows that use rowNumber++. The ten account and risk
            // rows get 1010 to 1019, the fifteen user rows 1020 to 1034, and the fifteen session
            // rows 1035 to 1049. The counter ends at 1050 after the last of them. The
            // auto-liquidate and commission rows use fixed indices 1080 to 1086 instead. Those
            // stay clear of the counter unless 31 or more counted rows are added before them; at
            // that point the counter would reach 1080 and indices would repeat.
            int rowNumber = 1010;
            // The balance comes from a cache keyed by account id, not from accountInfo. When the
            // cache has no entry for this id, TryGetValue reports a miss and leaves balance at the
            // default for double, so the account is created with a balance of 0 rather than
            // failing. The return value is ignored on purpose, so a missing entry and a real zero
            // balance look the same here.
            accountBalancesCache.TryGetValue(accountInfo.AccountId, out double balance);

            // AccountName is not copied directly. It goes through AvoidAccountNameDublication
            // together with the account id, and the result becomes the shown name. AssetId reuses
            // the same currency string as the asset pushed above, which is how the account and its
            // asset are tied together. Balance is the cached value read just before, or 0 on a
            // cache miss.
            var messageAccount = new MessageAccount()
            {
                AccountId = accountInfo.AccountId,
                AccountName = AvoidAccountNameDublication(accountInfo.AccountName, accountInfo.AccountId),
                AssetId = accountInfo.RmsInfo.Currency,
                Balance = balance,
            };

            // Each row pairs an Id with a group key, localized name and tooltip keys, a DataType
            // and a value. The DataType matches the value supplied: String for text, Double for
            // money and thresholds, Long for the quantity limits and Integer for session counts.
            // Rows that read userProfile use the null-conditional operator. With no profile, the
            // text rows get null and the session rows fall back to 0 through ??. Only three rows
            // set FormatingType to Money: MinAccountBalance, MinMarginBalance and
            // DefaultCommission.
            messageAccount.AccountAdditionalInfo = new List<AdditionalInfoItem>()
            {
                new AdditionalInfoItem()
                {
                    // Each Id in this list is distinct, and the group constants sort the rows into
                    // four sets. KEY_INFO_GROUP holds the two broker ids. KEY_GENERAL_GROUP holds
                    // the risk and auto-liquidate fields and the commission. KEY_USER_INFO_GROUP
                    // holds the profile fields, and KEY_ACTIVE_SESSIONS_INFO_GROUP holds the
                    // current, peak and max counts for five session kinds. Placing a new row in
                    // the list also fixes its counter value, so inserting one in the middle shifts
                    // the SortIndex of every counted row after it by one.
                    Id = "FcmId",
                    GroupInfo = KEY_INFO_GROUP,
                    NameKey = loc.key("FCM id"),
                    ToolTipKey = loc.key("The FCM (futures commission merchant) associated with this account."),
                    DataType = ComparingType.String,
                    Value = accountInfo.FcmId,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "IbId",
                    GroupInfo = KEY_INFO_GROUP,
                    NameKey = loc.key("IB id"),
                    ToolTipKey = loc.key("The IB (introducing broker) associated with this account."),
                    DataType = ComparingType.String,
                    Value = accountInfo.IbId,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "Status",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Status"),
                    ToolTipKey = loc.key("Status of the account, usually \"active\" or \"inactive\"."),
                    DataType = ComparingType.String,
                    Value = accountInfo.RmsInfo.Status,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "Algorithm",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Algorithm"),
                    ToolTipKey = loc.key("The risk management algorithm used for the account."),
                    DataType = ComparingType.String,
                    Value = accountInfo.RmsInfo.Algorithm,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MinAccountBalance",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Min account balance"),
                    ToolTipKey = loc.key("If applicable, the minimum account balance."),
                    DataType = ComparingType.Double,
                    Value = accountInfo.RmsInfo.MinAccountBalance,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MinMarginBalance",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Min margin balance"),
                    ToolTipKey = loc.key("If applicable, the minimum margin balance."),
                    DataType = ComparingType.Double,
                    Value = accountInfo.RmsInfo.MinMarginBalance,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "LossLimit",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Loss limit"),
                    ToolTipKey = loc.key("If applicable, the loss limit."),
                    DataType = ComparingType.Double,
                    Value = accountInfo.RmsInfo.LossLimit,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "BuyLimit",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Buy limit"),
                    ToolTipKey = loc.key("The maximum quantity allowed for buy orders."),
                    DataType = ComparingType.Long,
                    Value = accountInfo.RmsInfo.BuyLimit,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "SellLimit",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Sell limit"),
                    ToolTipKey = loc.key("The maximum quantity allowed for sell orders."),
                    DataType = ComparingType.Long,
                    Value = accountInfo.RmsInfo.SellLimit,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MaxOrderQty",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Max order qty"),
                    ToolTipKey = loc.key("The maximum quantity allowed for any orders."),
                    DataType = ComparingType.Long,
                    Value = accountInfo.RmsInfo.MaxOrderQty,
                    SortIndex = rowNumber++,
                },

                new AdditionalInfoItem()
                {
                    Id = "User",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("User"),
                    ToolTipKey = loc.key("User"),
                    DataType = ComparingType.String,
                    Value = userProfile?.User,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "UserType",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("UserType"),
                    ToolTipKey = loc.key("UserType"),
                    DataType = ComparingType.String,
                    Value = userProfile?.UserType,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "FirstName",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("FirstName"),
                    ToolTipKey = loc.key("FirstName"),
                    DataType = ComparingType.String,
                    Value = userProfile?.FirstName,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "LastName",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("LastName"),
                    ToolTipKey = loc.key("LastName"),
                    DataType = ComparingType.String,
                    Value = userProfile?.LastName,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "Address1",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("Address1"),
                    ToolTipKey = loc.key("Address1"),
                    DataType = ComparingType.String,
                    Value = userProfile?.Address1,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "Address2",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("Address2"),
                    ToolTipKey = loc.key("Address2"),
                    DataType = ComparingType.String,
                    Value = userProfile?.Address2,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "City",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("City"),
                    ToolTipKey = loc.key("City"),
                    DataType = ComparingType.String,
                    Value = userProfile?.City,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "StateProvinceRegion",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("StateProvinceRegion"),
                    ToolTipKey = loc.key("StateProvinceRegion"),
                    DataType = ComparingType.String,
                    Value = userProfile?.StateProvinceRegion,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "PostalCode",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("PostalCode"),
                    ToolTipKey = loc.key("PostalCode"),
                    DataType = ComparingType.String,
                    Value = userProfile?.PostalCode,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "Country",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("Country"),
                    ToolTipKey = loc.key("Country"),
                    DataType = ComparingType.String,
                    Value = userProfile?.Country,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "ResidencePhone",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("ResidencePhone"),
                    ToolTipKey = loc.key("ResidencePhone"),
                    DataType = ComparingType.String,
                    Value = userProfile?.ResidencePhone,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "WorkPhone",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("WorkPhone"),
                    ToolTipKey = loc.key("WorkPhone"),
                    DataType = ComparingType.String,
                    Value = userProfile?.WorkPhone,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MobilePhone",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("MobilePhone"),
                    ToolTipKey = loc.key("MobilePhone"),
                    DataType = ComparingType.String,
                    Value = userProfile?.MobilePhone,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "FaxPhone",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("FaxPhone"),
                    ToolTipKey = loc.key("FaxPhone"),
                    DataType = ComparingType.String,
                    Value = userProfile?.FaxPhone,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "Email",
                    GroupInfo = KEY_USER_INFO_GROUP,
                    NameKey = loc.key("Email"),
                    ToolTipKey = loc.key("Email"),
                    DataType = ComparingType.String,
                    Value = userProfile?.Email,
                    SortIndex = rowNumber++,
                },

                new AdditionalInfoItem()
                {
                    Id = "CurrentHistorySessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("CurrentHistorySessionCount"),
                    ToolTipKey = loc.key("CurrentHistorySessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.CurrentHistorySessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "CurrentMarketDataSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("CurrentMarketDataSessionCount"),
                    ToolTipKey = loc.key("CurrentMarketDataSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.CurrentMarketDataSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "CurrentOrdersSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("CurrentOrdersSessionCount"),
                    ToolTipKey = loc.key("CurrentOrdersSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.CurrentOrdersSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "CurrentPnlSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("CurrentPnlSessionCount"),
                    ToolTipKey = loc.key("CurrentPnlSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.CurrentPnlSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "CurrentRepositorySessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("CurrentRepositorySessionCount"),
                    ToolTipKey = loc.key("CurrentRepositorySessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.CurrentRepositorySessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "PeakHistorySessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("PeakHistorySessionCount"),
                    ToolTipKey = loc.key("PeakHistorySessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.PeakHistorySessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "PeakMarketDataSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("PeakMarketDataSessionCount"),
                    ToolTipKey = loc.key("PeakMarketDataSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.PeakMarketDataSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "PeakOrdersSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("PeakOrdersSessionCount"),
                    ToolTipKey = loc.key("PeakOrdersSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.PeakOrdersSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "PeakPnlSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("PeakPnlSessionCount"),
                    ToolTipKey = loc.key("PeakPnlSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.PeakPnlSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "PeakRepositorySessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("PeakRepositorySessionCount"),
                    ToolTipKey = loc.key("PeakRepositorySessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.PeakRepositorySessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MaxHistorySessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("MaxHistorySessionCount"),
                    ToolTipKey = loc.key("MaxHistorySessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.MaxHistorySessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MaxMarketDataSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("MaxMarketDataSessionCount"),
                    ToolTipKey = loc.key("MaxMarketDataSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.MaxMarketDataSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MaxOrdersSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("MaxOrdersSessionCount"),
                    ToolTipKey = loc.key("MaxOrdersSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.MaxOrdersSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MaxPnlSessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("MaxPnlSessionCount"),
                    ToolTipKey = loc.key("MaxPnlSessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.MaxPnlSessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "MaxRepositorySessionCount",
                    GroupInfo = KEY_ACTIVE_SESSIONS_INFO_GROUP,
                    NameKey = loc.key("MaxRepositorySessionCount"),
                    ToolTipKey = loc.key("MaxRepositorySessionCount"),
                    DataType = ComparingType.Integer,
                    Value = userProfile?.MaxRepositorySessionCount ?? 0,
                    SortIndex = rowNumber++,
                },
                new AdditionalInfoItem()
                {
                    Id = "AutoLiquidate",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Auto liquidate"),
                    ToolTipKey = loc.key("The maximum quantity allowed for any orders."),
                    DataType = ComparingType.String,
                    Value = accountInfo.RmsInfo.AutoLiquidate,
                    SortIndex = 1080,
                },
                new AdditionalInfoItem()
                {
                    Id = "AutoLiquidateCriteria",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Auto liquidate criteria"),
                    ToolTipKey = loc.key("The maximum quantity allowed for any orders."),
                    DataType = ComparingType.String,
                    Value = accountInfo.RmsInfo.AutoLiquidateCriteria,
                    SortIndex = 1081,
                },
                new AdditionalInfoItem()
                {
                    Id = "AutoLiquidateMaxMinAccountBalance",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Auto liquidate Max/Min account balance"),
                    ToolTipKey = loc.key("The maximum quantity allowed for any orders."),
                    DataType = ComparingType.Double,
                    Value = accountInfo.RmsInfo.AutoLiquidateMaxMinAccountBalance,
                    SortIndex = 1082,
                },
                new AdditionalInfoItem()
                {
                    Id = "AutoLiquidateThreshold",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Auto liquidate threshold"),
                    ToolTipKey = loc.key("The maximum quantity allowed for any orders."),
                    DataType = ComparingType.Double,
                    Value = accountInfo.RmsInfo.AutoLiquidateThreshold,
                    SortIndex = 1083,
                },
                new AdditionalInfoItem()
                {
                    Id = "DisableOnAutoLiquidate",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Disable on auto liquidate"),
                    ToolTipKey = loc.key("The maximum quantity allowed for any orders."),
                    DataType = ComparingType.String,
                    Value = accountInfo.RmsInfo.DisableOnAutoLiquidate,
                    SortIndex = 1084,
                },
                new AdditionalInfoItem()
                {
                    Id = "AutoLiquidateThresholdCurrentValue",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Auto-liquidate threshold value"),
                    ToolTipKey = loc.key("Auto-liquidate threshold value."),
                    DataType = ComparingType.Double,
                    Value = accountInfo.AutoLiquidateInfo.AutoLiquidateThresholdCurrentValue.Use ? accountInfo.AutoLiquidateInfo.AutoLiquidateThresholdCurrentValue.Value : 0,
                    SortIndex = 1085,
                },
                new AdditionalInfoItem()
                {
                    Id = "DefaultCommission",
                    GroupInfo = KEY_GENERAL_GROUP,
                    NameKey = loc.key("Default commission"),
                    ToolTipKey = loc.key("The default commission associated with the account for any fills."),
                    DataType = ComparingType.Double,
                    Value = (!double.IsNaN(accountInfo.RmsInfo.DefaultCommission) ? accountInfo.RmsInfo.DefaultCommission : 0),
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    SortIndex = 1086,
                }
            };

            // Two values near the end of the list are cleaned up before display. The
            // auto-liquidate current threshold is used only when its Use flag is set and is
            // otherwise shown as 0. A NaN default commission is replaced by 0, so a commission of
            // 0.5 stays 0.5 while NaN becomes 0. The account is returned with its complete row
            // list, ready for the caller to push.
            return messageAccount;
        }
    }
}
