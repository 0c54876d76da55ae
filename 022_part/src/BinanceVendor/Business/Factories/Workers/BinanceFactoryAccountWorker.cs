/*
 * Builds the account message a trading platform shows for one exchange connection, reading
 * everything from the vendor context's settings and cache. Create sets the headline balance and
 * fixed status rows. It adds the editable position-mode and margin-mode selectors, then a block of
 * rows for each asset balance. It ends by calling the overridable AddAvailibilityFuturesInfo to
 * append account-wide totals. The two callback properties must be assigned before Create runs,
 * because each built selector keeps the delegate that was current at that moment.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BinanceAPI.Enums;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceVendor.Properties;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using 낙;

namespace BinanceVendor.Business.Factories.Workers;


#nullable enable


internal class BinanceFactoryAccountWorker : IBinanceFactoryWorker<VendorContext, MessageAccount>
{
    /// <summary>
    /// Backing field for OnHedgeModeChangedCallback; null leaves the position-mode selector without
    /// a change handler.
    /// </summary>
    private Action<SettingItem>? onHedgeModeChangedCallback;

    /// <summary>
    /// Create copies this delegate into the selector's ValueChanged, so assigning it after an
    /// account message is built does not affect that message.
    /// </summary>
    public Action<SettingItem>? OnHedgeModeChangedCallback
    {
        get => onHedgeModeChangedCallback;
        set => onHedgeModeChangedCallback = value;
    }

    /// <summary>
    /// Backing field for OnMarginModeChangedCallback; null leaves the margin-mode selector without
    /// a change handler.
    /// </summary>
    private Action<SettingItem>? onMarginModeChangedCallback;

    /// <summary>
    /// Like the hedge-mode callback, it is read once per Create call and stored in the margin-mode
    /// selector's EditingInfo.
    /// </summary>
    public Action<SettingItem>? OnMarginModeChangedCallback
    {
        get => onMarginModeChangedCallback;
        set => onMarginModeChangedCallback = value;
    }

    /// <summary>
    /// Used as the account name whenever the custom name in settings is null or empty; derived
    /// workers can override it.
    /// </summary>
    private protected virtual string DefaultAccountName => Resources.BalanceAccount;

    /// <summary>
    /// Each call builds a new MessageAccount from the current cache state, so a refreshed account
    /// needs another call.
    /// </summary>
    public virtual MessageAccount Create(VendorContext context)
    {
        // ReSharper disable once ReplaceWithSingleAssignment.False
        double balance = 0d;

        // Only the futures feed gets a computed headline balance; every other feed reports 0. In
        // isolated margin mode the total is called with the extra Usdt and Bnfcr arguments, and in
        // other modes with the wallet-balance selector alone.
        if (context.Settings.FeedName == Resources.AccountFeedFutures)
        {
            balance = context.Cache.MarginMode == Resources.MarginModeIsolated
                ? AccountBalanceTotals.낿(context, b => b.WalletBalance, Resources.Usdt, Resources.Bnfcr).RoundTo(-4)
                : AccountBalanceTotals.낿(context, b => b.WalletBalance).RoundTo(-4);
        }

        var result = new MessageAccount
        {
            AccountId = Resources.DefaultAccountId,
            AccountName = string.IsNullOrEmpty(context.Settings.AccountCustomName)
                ? DefaultAccountName
                : context.Settings.AccountCustomName,
            AssetId = Resources.RequiredAcuracyAssetId,
            Balance = balance,
            NettingType = context.Cache.NettingType
        };

        // Assigning a fresh list here is what later Add calls append to, so the first four rows
        // always come first in the list whatever the mode.
        result.AccountAdditionalInfo = new List<AdditionalInfoItem>
        {
            new()
            {
                // The connection-status row is hidden and carries no value, so it reserves the id
                // without showing anything.
                Id = Resources.AccountAdditionalInfoIdConnectionStatus,
                Hidden = true
            },
            new()
            {
                Id = Resources.AccountAdditionalInfoIdRebateStatus,
                DataType = ComparingType.String,
                GroupInfo = Resources.AccountAdditionalInfoGroupStatus,
                NameKey = loc.key(Resources.AccountAdditionalInfoNameRebateStatus),
                SortIndex = 100,
                Value = context.IsRebateWorking ? Resources.AccountAdditionalInfoIdRebateStatusValueThere : Resources.AccountAdditionalInfoIdRebateStatusValueIsNot
            },
            new()
            {
                Id = Resources.AccountAdditionalInfoIdOpenOrders,
                NameKey = loc.key(Resources.AccountAdditionalInfoNameOpenOrders),
                GroupInfo = Resources.AccountGroupActiveData,
                DataType = ComparingType.Double,
                FormatingType = AdditionalInfoItemFormatingType.Count,
                SortIndex = 10,
                Value = context.Cache.Orders.Count
            },
            new()
            {
                Id = Resources.AccountAdditionalInfoIdOpenPositions,
                NameKey = loc.key(Resources.AccountAdditionalInfoNameOpenPositions),
                GroupInfo = Resources.AccountGroupActiveData,
                DataType = ComparingType.Double,
                FormatingType = AdditionalInfoItemFormatingType.Count,
                SortIndex = 20,
                Value = context.Cache.OpenedPositions.Length
            }
        };

        // On testnet neither selector is added, so the account shows no editable position or
        // margin mode there.
        if (!context.Settings.IsTestnet)
        {
            // The selector's current value is the cached netting type's description, and its
            // choices are the NetAndHedge and Netting descriptions, so the handler receives one of
            // those two strings.
            result.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = Resources.AccountAdditionalInfoIdHedgeMode,
                NameKey = loc._(Resources.AccountAdditionalInfoIdPositionMode, null, Resources.AccountAdditionalInfoVariablePart),
                ToolTipKey = loc._(Resources.AccountAdditionalInfoIdPositionMode, null, Resources.AccountAdditionalInfoVariablePart),
                GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
                SortIndex = 100,
                DataType = ComparingType.String,
                Value = context.Cache.NettingType.GetDescription(),
                EditingInfo = new EditingInfo
                {
                    SettingItem = new SettingItemSelector(Resources.AccountAdditionalInfoIdHedgeMode, context.Cache.NettingType.GetDescription(), [ NettingType.NetAndHedge.GetDescription(), NettingType.Netting.GetDescription() ], 0),
                    ValueChanged = OnHedgeModeChangedCallback
                }
            });

            // The margin-mode selector also needs the futures feed; its choices are the isolated
            // and crossed resource strings, and the current value is the cached margin mode.
            if (context.Settings.FeedName == Resources.AccountFeedFutures )
            {
                result.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Resources.AccountAdditionalInfoIdMarginMode,
                    NameKey = loc._(Resources.AccountAdditionalInfoNameMarginMode, null, Resources.AccountAdditionalInfoVariablePart),
                    ToolTipKey = loc._(Resources.AccountAdditionalInfoNameMarginMode, null, Resources.AccountAdditionalInfoVariablePart),
                    GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
                    SortIndex = 110,
                    DataType = ComparingType.String,
                    Value = context.Cache.MarginMode,
                    EditingInfo = new EditingInfo
                    {
                        SettingItem = new SettingItemSelector(Resources.AccountAdditionalInfoIdMarginMode, context.Cache.MarginMode, [ Resources.MarginModeIsolated, Resources.MarginModeCrossed ], 0),
                        ValueChanged = OnMarginModeChangedCallback
                    }
                });
            }
        }

        // The counter starts at 85 and rises once per asset, so each asset gets its own group
        // label. For example, the first two balances give groups ending in "85 <asset>" and "86
        // <asset>", in the order the cache lists them.
        int i = 85;
        foreach (var balanceItem in context.Cache.AccountInfo.Balances)
        {
            #pragma warning disable CA1305
            // CA1305 is suppressed because the interpolation formats the counter with the current
            // culture.
            string group = $"{Resources.ColumnGroup}{i} {balanceItem.Asset}";
            #pragma warning restore CA1305

            // Each asset gets balance, profit, collateral and withdrawable rows at sort indices 10
            // to 40 inside its group, keyed by the asset name plus a column suffix so ids stay
            // distinct across assets.
            result.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = $"{balanceItem.Asset}{Resources.BalanceColumn}",
                NameKey = loc.key(Resources.Balance),
                GroupInfo = group,
                DataType = ComparingType.Colorfull,
                CustomAssetID = balanceItem.Asset,
                SortIndex = 10,
                FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
                Value = balanceItem.WalletBalance
            });

            result.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = $"{balanceItem.Asset}{Resources.ProfitColumn}",
                NameKey = loc.key(Resources.AccountAdditionalInfoIdProfit),
                GroupInfo = group,
                DataType = ComparingType.Colorfull,
                CustomAssetID = balanceItem.Asset,
                SortIndex = 20,
                FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
                Value = balanceItem.UnrealizedProfit
            });

            result.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = $"{balanceItem.Asset}{Resources.CollateralColumn}",
                NameKey = loc.key(Resources.AccountAdditionalInfoIdCollateral),
                GroupInfo = group,
                DataType = ComparingType.Colorfull,
                CustomAssetID = balanceItem.Asset,
                SortIndex = 30,
                FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
                Value = balanceItem.MarginBalance
            });

            result.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = $"{balanceItem.Asset}{Resources.BalanceWithdrawColumn}",
                NameKey = loc.key(Resources.BalanceWithdraw),
                GroupInfo = group,
                DataType = ComparingType.Colorfull,
                CustomAssetID = balanceItem.Asset,
                SortIndex = 40,
                FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
                Value = balanceItem.MaxWithdrawAmount
            });

            // The Maximum row exists only on the futures feed and is shown only in crossed mode;
            // in isolated mode it is hidden and its value is NaN anyway.
            if (context.Settings.FeedName == Resources.AccountFeedFutures)
            {
                result.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = $"{balanceItem.Asset}{Resources.MaximumColumn}",
                    NameKey = loc.key(Resources.Maximum),
                    GroupInfo = group,
                    DataType = ComparingType.Colorfull,
                    SortIndex = 50,
                    FormatingType = AdditionalInfoItemFormatingType.Price,
                    Value = MaximumUsdm(balanceItem),
                    Visible = context.Cache.MarginMode == Resources.MarginModeCrossed
                });
            }

            i++;
        }

        // Runs for every feed, not just futures, so the totals below appear on all accounts unless
        // a derived worker overrides the method.
        AddAvailibilityFuturesInfo(result, context);

        return result;

        // The local function captures context, so it reads the same cache and margin mode as the
        // rest of Create.
        double MaximumUsdm(BinanceAccountBalance item)
        {
            if (context.Cache.MarginMode == Resources.MarginModeIsolated)
            {
                return double.NaN;
            }

            // Returns NaN when no index table is cached or none exists under the asset name joined
            // with RequiredAcuracyAssetId, leaving the cell empty rather than zero.
            if (context.Cache.AssetIndices is null || !context.Cache.AssetIndices.TryGetValue(item.Asset + Resources.RequiredAcuracyAssetId, out BinanceAssetIndex? assetIndex))
            {
                return double.NaN;
            }

            // The sum is cast to decimal for the multiplication. A NaN, infinite or out-of-range
            // double makes this cast throw OverflowException, which would abort the whole Create
            // call.
            decimal max = (decimal)(item.WalletBalance + item.UnrealizedProfit);

            // Takes the lower of the two conversions. For example, wallet 100 and unrealized -10
            // give max 90, and with bid 0.99 and ask 1.01 the result is 89.1. For a negative max
            // the larger rate wins, giving the more negative figure.
            return (double)Math.Min(max * assetIndex.BidRate, max * assetIndex.AskRate);
        }
    }

    /// <summary>
    /// Appends account-wide figures to the settings group. The negative sort indices put collateral
    /// and balance ahead of the other rows, and several rows are visible only in crossed mode.
    /// </summary>
    private protected virtual void AddAvailibilityFuturesInfo(MessageAccount target, VendorContext source)
    {
        // Collateral total always uses the wallet-balance selector without the Usdt and Bnfcr
        // arguments, so in isolated mode it can differ from the headline balance set in Create.
        target.AccountAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = Resources.AccountAdditionalInfoIdCollateralTotal,
            NameKey = loc.key(Resources.AccountAdditionalInfoNameCollateralTotal),
            GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
            DataType = ComparingType.Colorfull,
            FormatingType = AdditionalInfoItemFormatingType.Price,
            SortIndex = -10,
            Value = AccountBalanceTotals.낿(source, b => b.WalletBalance).RoundTo(-4)
        });

        // In isolated mode the balance sums margin balances with the Usdt and Bnfcr arguments;
        // otherwise it sums wallet balance plus unrealized profit for each item.
        target.AccountAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = Resources.AccountAdditionalInfoIdBalance,
            NameKey = loc.key(Resources.AccountAdditionalInfoNameBalance),
            GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
            DataType = ComparingType.Colorfull,
            FormatingType = AdditionalInfoItemFormatingType.Price,
            SortIndex = -5,
            Value = source.Cache.MarginMode == Resources.MarginModeIsolated
                ? AccountBalanceTotals.낿(source, b => b.MarginBalance, Resources.Usdt, Resources.Bnfcr).RoundTo(-4)
                : AccountBalanceTotals.낿(source, b => b.WalletBalance + b.UnrealizedProfit).RoundTo(-4)
        });

        // Taken directly from the cached account info rather than summed per asset, so it reflects
        // whatever total the cache last received.
        target.AccountAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = Resources.AccountAdditionalInfoIdProfitTotal,
            NameKey = loc.key(Resources.AccountAdditionalInfoIdProfit),
            GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
            DataType = ComparingType.Colorfull,
            FormatingType = AdditionalInfoItemFormatingType.Price,
            SortIndex = 10,
            Value = source.Cache.AccountInfo.TotalUnrealizedProfit.RoundTo(-4)
        });

        // The available-balance, maintenance-margin and equity rows stay in the list in isolated
        // mode but are hidden there.
        target.AccountAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = Resources.AccountAdditionalInfoIdTotalAvailableBalance,
            NameKey = loc.key(Resources.AccountAdditionalInfoNameTotalAvailableBalance),
            GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
            DataType = ComparingType.Colorfull,
            FormatingType = AdditionalInfoItemFormatingType.Price,
            SortIndex = 12,
            Value = source.Cache.AccountInfo.TotalFuturesAvailableBalance.RoundTo(-4),
            Visible = source.Cache.MarginMode == Resources.MarginModeCrossed
        });

        target.AccountAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = Resources.AccountAdditionalInfoIdTotalMarginRequired,
            NameKey = loc.key(Resources.AccountAdditionalInfoNameTotalMarginRequired),
            GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
            DataType = ComparingType.Colorfull,
            FormatingType = AdditionalInfoItemFormatingType.Price,
            SortIndex = 14,
            Value = source.Cache.AccountInfo.TotalMaintMargin.RoundTo(-4),
            Visible = source.Cache.MarginMode == Resources.MarginModeCrossed
        });

        target.AccountAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = Resources.AccountAdditionalInfoIdBalanceTotal,
            NameKey = loc.key(Resources.AccountAdditionalInfoNameBalanceTotal),
            GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
            DataType = ComparingType.Colorfull,
            FormatingType = AdditionalInfoItemFormatingType.Price,
            SortIndex = 16,
            Value = source.Cache.AccountInfo.TotalEquity.RoundTo(-4),
            Visible = source.Cache.MarginMode == Resources.MarginModeCrossed
        });

        // The margin ratio is sent as text formatted with LeverageNumberFormat in the current
        // culture, so this row is typed String rather than Colorfull.
        target.AccountAdditionalInfo.Add(new AdditionalInfoItem
        {
            Id = Resources.AccountAdditionalInfoIdMarginRatio,
            NameKey = loc.key(Resources.AccountAdditionalInfoNameMarginRatio),
            GroupInfo = Resources.AccountAdditionalInfoGroupSettings,
            DataType = ComparingType.String,
            SortIndex = 20,
            Value = source.Cache.AccountInfo.MarginRatio.ToString(Resources.LeverageNumberFormat)
        });
    }
}
