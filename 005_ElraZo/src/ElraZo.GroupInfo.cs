/*
 * Flattens one account's profile, account record and balances into a flat list of
 * AdditionalInfoItem entries, each with a group, an id, localized name and tooltip keys, a
 * comparing type and a value. The only method here is a private static helper of the partial
 * ElraZo class, so it uses no instance state and its output depends only on its three arguments
 * and the _SF and loc.key calls. Account, profile and core balance entries are always emitted. The
 * margin, cash and pattern-day-trader groups are appended only when the matching balances
 * sub-object is non-null.
 */
using System.Collections.Generic;
using ElraZo.RestApi.Models.Account.Profile;
using ElraZo.RestApi.Models.Account.Balances;

using TradingPlatform.BusinessLayer;


namespace ElraZo
{
    public sealed partial class ElraZo
    {
        /// <summary>
        /// Returns a new list the caller owns: 25 fixed entries (7 account, 2 profile, 16 balance)
        /// plus 5, 2 and 5 optional entries. That gives 25 to 37 items; for example, a balances
        /// object with Margin set but Cash and PatternDayTrader null yields 30. All three arguments
        /// are dereferenced while the list initializer runs, so a null profile, account or balances
        /// throws NullReferenceException before anything is returned. Every entry uses SortIndex
        /// 1010, so SortIndex never separates them and the list keeps the order in which it was
        /// built.
        /// </summary>
        private static List<AdditionalInfoItem> CreateAccountAdditionalInfo(Profile profile, global::ElraZo.RestApi.Models.Account.Profile.Account account,
            Balances balances
        ) {
            // The collection initializer adds the entries in the order written: first the account
            // fields, then the profile fields, then the balance fields. Each entry's GroupInfo
            // comes from one call shared by the whole block it belongs to. Some entries pass the
            // same _SF call for Id and NameKey, or for NameKey and ToolTipKey, so an id and its
            // label key can share a value. Keep that pairing when adding rows.
            List<AdditionalInfoItem> items = new List<AdditionalInfoItem>
            {
                new AdditionalInfoItem
                {
                    // The seven account entries share this GroupInfo call. Their values keep the
                    // field's own type, with DataType set to match: String for Classification,
                    // Status and Type, DateTime for DateCreated and LastUpdateDate, and Int for
                    // OptionLevel. DayTrader is the one exception, converted with ToString so it
                    // fits DataType String.
                    GroupInfo = _SF.낒냬(),

                    Id = _SF.낒납(),
                    NameKey = loc.key(_SF.낒납()),
                    ToolTipKey = loc.key(_SF.낒낷()),
                    DataType = ComparingType.String,
                    Value = account.Classification,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냬(),

                    Id = _SF.낒냂(),
                    NameKey = loc.key(_SF.낒낤()),
                    ToolTipKey = loc.key(_SF.낒냭()),
                    DataType = ComparingType.DateTime,
                    Value = account.DateCreated,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냬(),

                    Id = _SF.낒너(),
                    NameKey = loc.key(_SF.낒난()),
                    ToolTipKey = loc.key(_SF.낒냣()),
                    DataType = ComparingType.String,
                    Value = account.DayTrader.ToString(),
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냬(),

                    Id = _SF.낒넎(),
                    NameKey = loc.key(_SF.낒냤()),
                    ToolTipKey = loc.key(_SF.낒냡()),
                    DataType = ComparingType.Int,
                    Value = account.OptionLevel,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냬(),

                    Id = _SF.낒낙(),
                    NameKey = loc.key(_SF.낒낙()),
                    ToolTipKey = loc.key(_SF.낒낗()),
                    DataType = ComparingType.String,
                    Value = account.Status,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냬(),

                    Id = _SF.낒냕(),
                    NameKey = loc.key(_SF.낒냕()),
                    ToolTipKey = loc.key(_SF.낒냀()),
                    DataType = ComparingType.String,
                    Value = account.Type,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냬(),

                    Id = _SF.낒냞(),
                    NameKey = loc.key(_SF.낒냼()),
                    ToolTipKey = loc.key(_SF.낒넄()),
                    DataType = ComparingType.DateTime,
                    Value = account.LastUpdateDate,
                    SortIndex = 1010,
                },

                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냮(),

                    Id = _SF.낒냴(),
                    NameKey = loc.key(_SF.낒냖()),
                    ToolTipKey = loc.key(_SF.낒냖()),
                    DataType = ComparingType.String,
                    Value = profile.Id,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒냮(),

                    Id = _SF.낒냄(),
                    NameKey = loc.key(_SF.낒냋()),
                    ToolTipKey = loc.key(_SF.낒냋()),
                    DataType = ComparingType.String,
                    Value = profile.Name,
                    SortIndex = 1010,
                },

                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냆(),
                    NameKey = loc.key(_SF.낒냘()),
                    ToolTipKey = loc.key(_SF.낒날()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.OptionShortValue,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒남(),
                    NameKey = loc.key(_SF.낒낺()),
                    ToolTipKey = loc.key(_SF.낒낚()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.TotalEquity,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냸(),
                    NameKey = loc.key(_SF.낒냸()),
                    ToolTipKey = loc.key(_SF.낒낸()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.ClosePL,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒낦(),
                    NameKey = loc.key(_SF.낒낽()),
                    ToolTipKey = loc.key(_SF.낒냵()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.CurrentRequirement,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냚(),
                    NameKey = loc.key(_SF.낒냚()),
                    ToolTipKey = loc.key(_SF.낒냇()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.Equity,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒넁(),
                    NameKey = loc.key(_SF.낒넏()),
                    ToolTipKey = loc.key(_SF.낒넏()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.LongMarketValue,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냧(),

                    NameKey = loc.key(_SF.낒냪()),
                    ToolTipKey = loc.key(_SF.낒냪()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.MarketValue,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냟(),
                    NameKey = loc.key(_SF.낒냟()),
                    ToolTipKey = loc.key(_SF.낒넑()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.OpenPL,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒낵(),
                    NameKey = loc.key(_SF.낒났()),
                    ToolTipKey = loc.key(_SF.낒낡()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.OptionLongValue,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒낲(),
                    NameKey = loc.key(_SF.낒낕()),
                    ToolTipKey = loc.key(_SF.낒낢()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.OptionRequirement,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒낶(),
                    NameKey = loc.key(_SF.낒낾()),
                    ToolTipKey = loc.key(_SF.낒낓()),
                    DataType = ComparingType.Int,
                    Value = balances.PendingOrdersCount,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒낻(),
                    NameKey = loc.key(_SF.낒냐()),
                    ToolTipKey = loc.key(_SF.낒냐()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.ShortMarketValue,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냝(),
                    NameKey = loc.key(_SF.낒냜()),
                    ToolTipKey = loc.key(_SF.낒냻()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.StockLongValue,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냁(),
                    NameKey = loc.key(_SF.낒냱()),
                    ToolTipKey = loc.key(_SF.낒냠()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.TotalCash,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒낔(),
                    NameKey = loc.key(_SF.낒냩()),
                    ToolTipKey = loc.key(_SF.낒냗()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.UnclearedFunds,
                    SortIndex = 1010,
                },
                new AdditionalInfoItem
                {
                    GroupInfo = _SF.낒낟(),

                    Id = _SF.낒냿(),
                    NameKey = loc.key(_SF.낒낫()),
                    ToolTipKey = loc.key(_SF.낒넊()),
                    DataType = ComparingType.Double,
                    Value = (double)balances.PendingCash,
                    SortIndex = 1010,
                },
            };

            // Margin is optional on the balances object. Without this check, reading
            // balances.Margin.FedCall on a null Margin would throw and no list would be returned
            // at all. When Margin is null, the five margin entries are simply left out and the
            // list stays at the items built so far.
            if (balances.Margin != null)
            {
                // AddRange appends after every earlier entry, so the margin entries always follow
                // the sixteen core balance entries in the returned list.
                items.AddRange(new AdditionalInfoItem[]
                {
                    new AdditionalInfoItem
                    {
                        // The five margin entries share one GroupInfo call that is different from
                        // the core balance group. Each numeric field is cast to double to go with
                        // ComparingType.Double. Sweep uses the same _SF call for its Id, NameKey
                        // and ToolTipKey.
                        GroupInfo = _SF.낒냃(),

                        Id = _SF.낒냒(),
                        NameKey = loc.key(_SF.낒넇()),
                        ToolTipKey = loc.key(_SF.낒냾()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.Margin.FedCall,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒냃(),

                        Id = _SF.낒낖(),
                        NameKey = loc.key(_SF.낒넃()),
                        ToolTipKey = loc.key(_SF.낒냔()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.Margin.OptionBuyingPower,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒냃(),

                        Id = _SF.낒냦(),
                        NameKey = loc.key(_SF.낒냳()),
                        ToolTipKey = loc.key(_SF.낒넋()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.Margin.StockBuyingPower,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒냃(),

                        Id = _SF.낒냍(),
                        NameKey = loc.key(_SF.낒냉()),
                        ToolTipKey = loc.key(_SF.낒냰()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.Margin.StockShortValue,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒냃(),

                        Id = _SF.낒넆(),
                        NameKey = loc.key(_SF.낒넆()),
                        ToolTipKey = loc.key(_SF.낒넆()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.Margin.Sweep,
                        SortIndex = 1010,
                    }
                });
            }

            // Same guard as for Margin: a null Cash skips these two entries instead of throwing on
            // balances.Cash.CashAvailable. It is checked independently of Margin, so either, both
            // or neither group may appear.
            if (balances.Cash != null)
            {
                // Appended after the margin entries when both exist, or directly after the core
                // balances when Margin was null.
                items.AddRange(new AdditionalInfoItem[]
                {
                    new AdditionalInfoItem
                    {
                        // Both cash entries share this group call. CashAvailable reuses its Id
                        // call as the NameKey, while UnsettledFunds has separate calls for Id,
                        // name and tooltip.
                        GroupInfo = _SF.낒냨(),

                        Id = _SF.낒냺(),
                        NameKey = loc.key(_SF.낒냺()),
                        ToolTipKey = loc.key(_SF.낒낳()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.Cash.CashAvailable,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒냨(),

                        Id = _SF.낒냈(),
                        NameKey = loc.key(_SF.낒낛()),
                        ToolTipKey = loc.key(_SF.낒냫()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.Cash.UnsettledFunds,
                        SortIndex = 1010,
                    }
                });
            }

            // A null PatternDayTrader leaves out its five entries, on the same pattern as the
            // Margin and Cash checks above. This group is appended last, so when present it always
            // ends the list.
            if (balances.PatternDayTrader != null)
            {
                // Each field of PatternDayTrader is read here without further null checks, so only
                // the sub-object itself is guarded.
                items.AddRange(new AdditionalInfoItem[]
                {
                    new AdditionalInfoItem
                    {
                        // The entries for FedCall, OptionBuyingPower, StockBuyingPower and
                        // StockShortValue use the same Id and ToolTipKey calls as the matching
                        // margin entries. When both groups are present, those four pairs differ
                        // only in GroupInfo and, for the first three, in NameKey. MaintenanceCall
                        // is the one field here with no margin counterpart.
                        GroupInfo = _SF.낒넀(),

                        Id = _SF.낒냒(),
                        NameKey = loc.key(_SF.낒냹()),
                        ToolTipKey = loc.key(_SF.낒냾()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.PatternDayTrader.FedCall,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒넀(),

                        Id = _SF.낒넉(),
                        NameKey = loc.key(_SF.낒낥()),
                        ToolTipKey = loc.key(_SF.낒낼()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.PatternDayTrader.MaintenanceCall,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒넀(),

                        Id = _SF.낒낖(),
                        NameKey = loc.key(_SF.낒낖()),
                        ToolTipKey = loc.key(_SF.낒냔()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.PatternDayTrader.OptionBuyingPower,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒넀(),

                        Id = _SF.낒냦(),
                        NameKey = loc.key(_SF.낒냦()),
                        ToolTipKey = loc.key(_SF.낒넋()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.PatternDayTrader.StockBuyingPower,
                        SortIndex = 1010,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = _SF.낒넀(),

                        Id = _SF.낒냍(),
                        NameKey = loc.key(_SF.낒냉()),
                        ToolTipKey = loc.key(_SF.낒냰()),
                        DataType = ComparingType.Double,
                        Value = (double)balances.PatternDayTrader.StockShortValue,
                        SortIndex = 1010,
                    }
                });
            }

            // The list is returned without sorting or removing duplicates, so its order is exactly
            // the build order: account, profile, core balances, then whichever optional groups
            // passed their null checks.
            return items;
        }
    }
}
