/*
 * Builds the platform's account message for a portfolio margin account from a VendorContext,
 * creating a new MessageAccount each time Create is called. The account name comes from the custom
 * name in the settings if one is set. The netting type and most figures are read from the context
 * cache. Fifteen fixed additional-info items are created first: three hidden entries, a rebate
 * status, order and position counts, an editable netting selector and eight account-level figures.
 * Then eleven items are appended for every entry in the cache's balance list. Nothing is stored on
 * the instance, so the result reflects only the cache contents at the moment of the call.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using 낙;

namespace 낗
{
    /// <summary>
    /// Specialises BinanceFactoryAccountWorker for portfolio margin by overriding the fallback
    /// account name and the construction of the account message.
    /// </summary>
    class PortfolioMarginAccountCreator : BinanceFactoryAccountWorker
    {
        /// <summary>
        /// Name used when the settings carry no custom account name; Create falls back to it
        /// whenever AccountCustomName is null or empty.
        /// </summary>
        private protected override string DefaultAccountName => a.co.냶낢();

        /// <summary>
        /// Requires context.Settings, context.Cache, context.Cache.AccountInfo and its Balances to
        /// be non-null, because each is dereferenced without a check and a null throws
        /// NullReferenceException before anything is returned. The list length is 15 plus 11 per
        /// balance: with two balances it holds 37 items, and with an empty balance list only the 15
        /// fixed ones.
        /// </summary>
        public override TradingPlatform.BusinessLayer.Integration.MessageAccount Create(낙.VendorContext context)
        {
            // NettingType is copied from the cache here and read again for the netting selector
            // below, so the account property and the displayed selection agree for the same
            // snapshot.
            var messageAccount = new TradingPlatform.BusinessLayer.Integration.MessageAccount
            {
                AccountId = a.co.낒냅(),
                AccountName = string.IsNullOrEmpty(context.Settings.AccountCustomName) ? DefaultAccountName : context.Settings.AccountCustomName,
                NettingType = context.Cache.NettingType
            };
            // Items are spread over several GroupInfo groups, and SortIndex only orders items that
            // share a group. The orders and positions counts share one group at 10 and 20. The
            // netting selector and the account figures share another, running 100, 120, 130 and so
            // on up to 190 in steps of ten. The rebate item sits alone in its own group at 100.
            // The collection initializer fixes both the list order and these indexes.
            messageAccount.AccountAdditionalInfo = new List<TradingPlatform.BusinessLayer.AdditionalInfoItem> { new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    // The first three entries carry only an Id and Hidden = true. They have no
                    // name, group or value, so they stay hidden from display.
                    Id = a.co.낭냱(),
                    Hidden = true
                }, new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.냶냧(),
                    Hidden = true
                }, new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.낭넏(),
                    Hidden = true
                }, new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.낭냧(),
                    DataType = TradingPlatform.BusinessLayer.ComparingType.String,
                    GroupInfo = a.co.낭냪(),
                    NameKey = TradingPlatform.BusinessLayer.loc.key(a.co.낭냟()),
                    SortIndex = 100,
                    Value = context.IsRebateWorking ? a.co.낭낵() : a.co.낭넑()
                }, new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.낭났(),
                    NameKey = TradingPlatform.BusinessLayer.loc.key(a.co.낭낡()),
                    GroupInfo = a.co.낭낲(),
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Integer,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Normal,
                    SortIndex = 10,
                    Value = context.Cache.Orders.Count
                }, new TradingPlatform.BusinessLayer.AdditionalInfoItem 
                { 
                    Id = a.co.낭낕(),
                    NameKey = TradingPlatform.BusinessLayer.loc.key(a.co.낭낢()), 
                    GroupInfo = a.co.낭낲(),
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Integer,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Normal,
                    SortIndex = 20,
                    Value = context.Cache.OpenedPositions.Length
                },new TradingPlatform.BusinessLayer.AdditionalInfoItem 
                { 
                    Id = a.co.낭낶(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.낭낾(), null, a.co.냶낶()), 
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.낭낾(), null, a.co.냶낶()), 
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 100,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.String,
                    Value = context.Cache.NettingType.GetDescription(),
                    EditingInfo = new TradingPlatform.BusinessLayer.EditingInfo() 
                    {
                        SettingItem = new TradingPlatform.BusinessLayer.SettingItemSelector(a.co.낭낶(), context.Cache.NettingType.GetDescription(), new List<string> 
                        { 
                            TradingPlatform.BusinessLayer.NettingType.Netting.GetDescription(),
                            TradingPlatform.BusinessLayer.NettingType.Hedging.GetDescription()
                        }, 0),
                        ValueChanged = OnHedgeModeChangedCallback
                    }
                }, new TradingPlatform.BusinessLayer.AdditionalInfoItem
                { 
                    Id = a.co.냶낾(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낓(), null, a.co.냶낶()), 
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낻(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 120,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    FormatingType =  TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    CustomAssetID = a.co.낭넁(),
                    Value = (double)context.Cache.AccountInfo.AccountEquity
                }, 
                new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.냶냐(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냝(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냜(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 130,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    FormatingType =  TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    CustomAssetID = a.co.낭넁(),
                    Value = (double)context.Cache.AccountInfo.ActualEquity
                },
                new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.냶냻(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냁(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냁(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 140,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    FormatingType =  TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    CustomAssetID = a.co.낭넁(),
                    Value = (double)context.Cache.AccountInfo.AccountInitialMargin
                },
                new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.냶냱(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냠(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낔(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 150,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    FormatingType =  TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    CustomAssetID = a.co.낭넁(),
                    Value = (double)context.Cache.AccountInfo.AccountMaintenanceMargin
                },
                new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.냶냩(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.낒낧(), null, a.co.냶낶()),
                    ToolTipKey =  TradingPlatform.BusinessLayer.loc._(a.co.냶냗(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 160,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.String,
                    Value = context.Cache.AccountInfo.AccountStatus
                },
                new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.냶냿(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.낭낫(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낫(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 170,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    CustomAssetID = a.co.낭넁(),
                    Value = (double)context.Cache.AccountInfo.VirtualMaxWithdrawAmount
                },
                new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.낭냔(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶넊(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶넊(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 180,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    CustomAssetID = a.co.낭넁(),
                    Value = (double)context.Cache.AccountInfo.TotalAvailableBalance
                },
                new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = a.co.냶냃(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냒(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶넇(), null, a.co.냶낶()),
                    GroupInfo = a.co.낭낻(),
                    SortIndex = 190,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    CustomAssetID = a.co.낭넁(),
                    Value = (double)context.Cache.AccountInfo.TotalMarginOpenLoss
                }
            };

            // Counter that becomes part of each balance's group name. It starts at 85 and grows by
            // one per balance, so the first balance gets 85, the second 86, and so on in the order
            // Balances enumerates.
            var idx = 85;
            // Each balance adds exactly eleven items, all sharing one group name, with SortIndex
            // 10 through 110 in steps of ten. The order of the Add calls below therefore matches
            // their order within the group.
            foreach (var balance in context.Cache.AccountInfo.Balances)
            {
                // The group name joins a prefix, the running idx, a separator and the asset code.
                // For idx 85 and an asset "X" it is prefix + "85" + separator + "X". If the same
                // asset appears twice, its two groups still differ by the number.
                var groupName = $"{a.co.낭냻()}{idx}{a.co.낒낥()}{balance.Asset}";
                // Ids are the asset code plus a fixed suffix, so they are unique per asset only
                // while the suffixes differ. An asset repeated in Balances yields repeated Ids.
                // CustomAssetID is set to the balance's own asset, so per-balance figures are tied
                // to that asset rather than to the shared CustomAssetID of the account-level
                // items.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶냾(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낖(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낖(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 10,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.TotalWalletBalance.낿(double.NaN)
                });
                // Same pattern as the item above: identical GroupInfo and CustomAssetID, the next
                // SortIndex (20), and the value passed through 낿 with double.NaN like every other
                // per-balance figure.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶넃(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냔(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냔(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 20,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.CrossMarginAsset.낿(double.NaN)
                });
                // Third item of the balance group, at SortIndex 30. Its tooltip key differs from
                // its name key, unlike the first two items, which reuse one key for both.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶냦(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냳(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶넋(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 30,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.CrossMarginBorrowed.낿(double.NaN)
                });
                // Fourth item of the balance group at SortIndex 40, built from CrossMarginFree
                // with the same group, asset and formatting as its neighbours.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶냍(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냉(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냰(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 40,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.CrossMarginFree.낿(double.NaN)
                });
                // Fifth item at SortIndex 50. Changing any SortIndex here moves the row within the
                // asset's group, because all eleven rows share groupName.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶넆(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냨(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냺(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 50,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.CrossMarginInterest.낿(double.NaN)
                });
                // Sixth item at SortIndex 60, built from CrossMarginLocked. The Id suffix must
                // stay distinct from the other ten in this loop to keep Ids unique within one
                // asset.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶낳(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냈(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낛(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 60,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.CrossMarginLocked.낿(double.NaN)
                });
                // Seventh item at SortIndex 70, built from UmWalletBalance.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶냫(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶넀(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냹(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 70,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.UmWalletBalance.낿(double.NaN)
                });
                // Eighth item at SortIndex 80, built from UmUnrealizedPnl, which follows the
                // wallet balance just above it in the group.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶넉(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낥(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낼(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 80,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.UmUnrealizedPnl.낿(double.NaN)
                });
                // Ninth item at SortIndex 90, built from CmWalletBalance.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶냥(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냽(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낝(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 90,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.CmWalletBalance.낿(double.NaN)
                });
                // Tenth item at SortIndex 100, built from CmUnrealizedPnl, which follows the
                // wallet balance just above it in the group.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶낹(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶내(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낯(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 100,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.CmUnrealizedPnl.낿(double.NaN)
                });
                // Eleventh and last item at SortIndex 110, built from NegativeBalance. A twelfth
                // row would continue at 120 to stay after it.
                messageAccount.AccountAdditionalInfo.Add(new TradingPlatform.BusinessLayer.AdditionalInfoItem
                {
                    Id = balance.Asset + a.co.냶낪(),
                    NameKey = TradingPlatform.BusinessLayer.loc._(a.co.냶낱(), null, a.co.냶낶()),
                    ToolTipKey = TradingPlatform.BusinessLayer.loc._(a.co.냶냓(), null, a.co.냶낶()),
                    GroupInfo = groupName,
                    DataType = TradingPlatform.BusinessLayer.ComparingType.Double,
                    CustomAssetID = balance.Asset,
                    SortIndex = 110,
                    FormatingType = TradingPlatform.BusinessLayer.AdditionalInfoItemFormatingType.Currency,
                    Value = balance.NegativeBalance.낿(double.NaN)
                });

                // Incremented only after all eleven items are added, so every item of one balance
                // shares the same number in its group name.
                idx += 1;
            }

            // The returned object is freshly built and not kept by this class. Any later change to
            // the cache shows up only when Create is called again.
            return messageAccount;
        }
    }
}
