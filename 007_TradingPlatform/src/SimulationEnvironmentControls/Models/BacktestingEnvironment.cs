/*
 * Holds the parameters of a backtesting run: the date range, an optional separate quote-generation
 * start, the initial balance, the account count and a list of symbol items. The parameters
 * round-trip through the platform's SettingItem list. The Settings getter emits general items plus
 * one group that holds a nested group per symbol, keyed by the item's UniqueId. The setter reads
 * items back by name and matches each nested group to an existing symbol item by UniqueId, or
 * creates a new market-replay item. Items added through AddSymbol or the setter are subscribed so
 * that a symbol change raises SymbolItemsChanged. IsValidParameters checks the configuration, and
 * CalculateHashForHistoryCache reduces the history-affecting inputs to one hash.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;

using TradingPlatform.BusinessLayer;

namespace SimulationEnvironmentControls.Models;

public sealed class BacktestingEnvironment : ICustomizable, IValidtaeParametrs
{
    /// <summary>
    /// The list reference is fixed, but its contents change through AddSymbol, RemoveSymbol and the
    /// Settings setter.
    /// </summary>
    public readonly IList<SymbolItem> SymbolItems;

    public event Action SymbolItemsChanged;

    public DateTime From { get; set; }

    public DateTime To { get; set; }

    public DateTime QuoteGenerationStartDateTime { get; set; }

    public bool UseSepareteQuoteGenerationStartDateTime { get; set; }

    public int InitialBalance { get; private set; }

    public int AccountsCount { get; private set; }

    public bool UseMultiAccounts { get; set; }

    public IList<SettingItem> Settings
    {
        get
        {
            // General items come first, and the initial balance has a minimum of 10 and a step of
            // 10.
            List<SettingItem> settings = new()
            {
                new SettingItemInteger(manual.евлащод.вщкюиы, InitialBalance)
                {
                    Text = loc._(manual.тпясэ.вллтягыш),
                    Minimum = 10,
                    Increment = 10,
                    SortIndex = 10
                },
                new SettingItemDateTime(manual.евлащод.роюпр, From) { VisibilityMode = VisibilityMode.Show },
                new SettingItemDateTime(manual.евлащод.йнм, To) { VisibilityMode = VisibilityMode.Show },
                new SettingItemDateTime(manual.евлащод.шавюкэ, QuoteGenerationStartDateTime) { VisibilityMode = VisibilityMode.Show },
                new SettingItemBoolean(manual.евлащод.люаняюкэохши, UseSepareteQuoteGenerationStartDateTime) { VisibilityMode = VisibilityMode.Show }
            };

            // The account-count item, limited to 1–100, is emitted only while UseMultiAccounts is
            // true. When it is absent, the setter leaves AccountsCount unchanged.
            if (UseMultiAccounts)
            {
                settings.Add(new SettingItemInteger(manual.евлащод.кньйнцн, AccountsCount)
                {
                    Text = loc._(manual.тпясэ.вллтягыш),
                    Minimum = 1,
                    Increment = 1,
                    Maximum = 100,
                    SortIndex = 11
                });
            }

            // The visual group is applied before the symbol groups are added, so only the general
            // items carry it.
            settings.ApplyVisualGroup(new SettingItemVisualGroup(manual.евлащод.йнмюб));

            List<SettingItem> symbolsSettings = new();

            foreach (SymbolItem item in SymbolItems)
            {
                // Items without a symbol are not written out, so a round trip through Settings
                // drops them.
                if (item.Symbol is null)
                {
                    continue;
                }

                IList<SettingItem> settings2 = item.Settings;

                // The group name is the item's UniqueId, which the setter later uses to find the
                // same item again.
                symbolsSettings.Add(new SettingItemGroup(item.UniqueId, settings2));

                // The label joins the symbol name with its connection's name. If the connection
                // lookup yields null, the interpolation contributes an empty string.
                SettingItemVisualGroup visualGroup2 = new($"{item.Symbol.Name}{manual.еюлщт}{Core.Instance.Connections[item.Symbol.ConnectionId]?.Name}{manual.гпювнй}");

                settings2.ApplyVisualGroup(visualGroup2);
            }

            settings.Add(new SettingItemGroup(manual.евлащод.дюммше, symbolsSettings));

            return settings;
        }
        set
        {
            // Each value is applied only when an item with that name and type is present. Missing
            // items leave the current value as it is.
            if (value.GetItemByName(manual.евлащод.вщкюиы) is SettingItemInteger settingItemInteger1)
            {
                InitialBalance = (int)settingItemInteger1.Value;
            }

            if (value.GetItemByName(manual.евлащод.кньйнцн) is SettingItemInteger settingItemInteger2)
            {
                AccountsCount = (int)settingItemInteger2.Value;
            }

            if (value.GetItemByName(manual.евлащод.роюпр) is SettingItemDateTime settingItemDateTime1)
            {
                From = (DateTime)settingItemDateTime1.Value;
            }

            if (value.GetItemByName(manual.евлащод.йнм) is SettingItemDateTime settingItemDateTime2)
            {
                To = (DateTime)settingItemDateTime2.Value;
            }

            if (value.GetItemByName(manual.евлащод.шавюкэ) is SettingItemDateTime settingItemDateTime3)
            {
                QuoteGenerationStartDateTime = (DateTime)settingItemDateTime3.Value;
            }

            if (value.GetItemByName(manual.евлащод.люаняюкэохши) is SettingItemBoolean settingItemBoolean)
            {
                UseSepareteQuoteGenerationStartDateTime = (bool)settingItemBoolean.Value;
            }

            if (value.GetItemByName(manual.евлащод.дюммше) is SettingItemGroup settingItemGroup)
            {
                foreach (SettingItem settingItem in (List<SettingItem>)settingItemGroup.Value)
                {
                    // Entries that are not groups holding a List<SettingItem> are ignored.
                    if (settingItem is not SettingItemGroup itemGroup || itemGroup.Value is not List<SettingItem> symbolSettings)
                    {
                        continue;
                    }

                    // A group whose name matches no existing UniqueId produces a new market-replay
                    // item. That item is subscribed the same way as one created by AddSymbol.
                    SymbolItem? symboltem = SymbolItems.FirstOrDefault(x => x?.UniqueId == itemGroup.Name);

                    if (symboltem is null)
                    {
                        symboltem = new SymboltemMarketReplay();
                        SymbolItems.Add(symboltem);
                        symboltem.SymbolChanged += S_SymbolChanged;
                    }

                    symboltem.Settings = symbolSettings;

                }

                return;
            }
        }
    }

    /// <summary>
    /// Defaults: To is the platform's current UTC time and From is one month earlier. AddMonths
    /// clamps the day, so the 31st becomes the last day of a shorter previous month. Quote
    /// generation starts at From, with a balance of 100000 and one account.
    /// </summary>
    public BacktestingEnvironment()
    {
        SymbolItems = new List<SymbolItem>();

        To = Core.Instance.TimeUtils.DateTimeUtcNow;
        From = To.AddMonths(-1);
        QuoteGenerationStartDateTime = From;

        InitialBalance = 100_000;
        AccountsCount = 1;
        UseMultiAccounts = true;
    }

    /// <summary>
    /// Copies by round-tripping through Settings on top of the defaults. Symbol items are recreated
    /// as new market-replay items, and a source with UseMultiAccounts false leaves AccountsCount at
    /// 1.
    /// </summary>
    public BacktestingEnvironment(BacktestingEnvironment backtestingEnvironment) : this()
    {
        Settings = backtestingEnvironment.Settings;
    }

    /// <summary>
    /// The item is subscribed before it is returned, so later changes to its symbol raise
    /// SymbolItemsChanged.
    /// </summary>
    public SymbolItem AddSymbol()
    {
        SymboltemMarketReplay symboltem = new();
        symboltem.SymbolChanged += S_SymbolChanged;
        SymbolItems.Add(symboltem);

        return symboltem;
    }

    /// <summary>
    /// Unsubscribes the removed item and then notifies listeners that the list changed.
    /// </summary>
    public void RemoveSymbol(SymbolItem symboltem)
    {
        SymbolItems.Remove(symboltem);
        symboltem.SymbolChanged -= S_SymbolChanged;

        SymbolItemsChanged?.Invoke();
    }

    private void S_SymbolChanged()
    {
        SymbolItemsChanged?.Invoke();
    }

    /// <summary>
    /// Checks run in a fixed order and stop at the first failure, which supplies its own error. On
    /// success the error is null.
    /// </summary>
    public bool IsValidParameters(out string? error)
    {
        if(!SymbolItems.Any())
        {
            error = manual.тшанп_ячлбнкю;
            return false;
        }

        foreach (SymbolItem item in SymbolItems)
        {
            // Each item's own validation runs before the date checks, and the first failing item's
            // error is returned as is.
            if (!((SymboltemMarketReplay)item).IsValidParameters(out error))
            {
                return false;
            }
        }

        // The range must be non-empty, so From equal to To fails.
        if (From >= To)
        {
            error = manual.тюрю_кер_бяецн_2_яейс;
            return false;
        }

        // The end may not lie in the future relative to the platform's UTC clock.
        if (To > Core.Instance.TimeUtils.DateTimeUtcNow)
        {
            error = manual.дюрю_кер_3_вслемшцн_цнд;
            return false;
        }

        if (UseSepareteQuoteGenerationStartDateTime)
        {
            // Checked only when the separate start is enabled. The bounds are inclusive, so a
            // start equal to From or To passes.
            if (QuoteGenerationStartDateTime > To || QuoteGenerationStartDateTime < From)
            {
                error = manual.тюрю_цемепюжхх_йнрнпюъ_днкфмю_анкэье_2_яейс;
                return false;
            }
        }

        // Only items with a clearing type other than None take part in the session check below.
        IEnumerable<SymboltemMarketReplay> orders = SymbolItems.OfType<SymboltemMarketReplay>().Where(a => a.ClearingParameters.ClearingType != ObStatusClearingType.None);
       
        if(orders.Any())
        {
            // Passes if at least one clearing-enabled item has an active clearing session. Each
            // item's container is resolved as custom, then the symbol's own, then the default
            // instance.
            if(!orders.Any(a =>
            {
                ISessionsContainer? sessionsContainer = a.CustomSessionContainer;
                sessionsContainer ??= a.Symbol.FindSessionsContainer();
                sessionsContainer ??= DefaultSessionsContainer.Instance;

                if (sessionsContainer is null)
                {
                    return false;
                }

                return sessionsContainer.ActiveSessions.Any(s => s.Type == SessionType.Clearing);
            }))
            {
                error = manual.сйюгюмн_ме_имне_онкнфемхе_яннрберресчыхл_яеяяхх;
                return false;
            }
        }

        error = null;
        return true;
    }

    /// <summary>
    /// Replaces each non-null symbol with the instance Core returns for its creation info. Items
    /// without a symbol are left untouched.
    /// </summary>
    public void RefreshSymbols()
    {
        foreach (SymbolItem symbolItem in SymbolItems)
        {
            if (symbolItem.Symbol is not null)
            {
                symbolItem.Symbol = Core.Instance.GetSymbol(symbolItem.Symbol.CreateInfo());
            }
        }
    }

    /// <summary>
    /// Combines the range and, for each item, the symbol id and its generation parameters.
    /// Conditional fields are added only when they take effect, so changing CustomDomLevelSize
    /// while the size type is not Custom leaves the hash unchanged. System.HashCode is seeded per
    /// process, so the result is comparable only within one run.
    /// </summary>
    public int CalculateHashForHistoryCache()
    {
        HashCode hashCode = new();

        hashCode.Add(From);
        hashCode.Add(To);

        foreach (SymboltemMarketReplay item in SymbolItems)
        {
            hashCode.Add(item.Symbol.Id);

            hashCode.Add(item.DomQuoteGenerationParameters.HistoryType);
            hashCode.Add(item.DomQuoteGenerationParameters.Period);
            hashCode.Add(item.DomQuoteGenerationParameters.ModellingSchema);
            hashCode.Add(item.DomQuoteGenerationParameters.AskOffset);
            hashCode.Add(item.DomQuoteGenerationParameters.BidOffset);
            hashCode.Add(item.DomQuoteGenerationParameters.DomLevelSizeType);

            // The custom level size matters only for the Custom size type.
            if (item.DomQuoteGenerationParameters.DomLevelSizeType == DomLevelSizeType.Custom)
            {
                hashCode.Add(item.DomQuoteGenerationParameters.CustomDomLevelSize);
            }

            hashCode.Add(item.DomQuoteGenerationParameters.AggregateTrades);
            if (item.DomQuoteGenerationParameters.AggregateTrades)
            {
                hashCode.Add(item.DomQuoteGenerationParameters.AggregateTradesTime);
            }

            hashCode.Add(item.LastQuoteGenerationParameters.EnableGeneration);
            // Custom mode hashes the Last parameters' own period, schema and aggregation.
            if (item.LastQuoteGenerationParameters.EnableGeneration == QuoteGenerationParametersGenerationType.Custom)
            {
                hashCode.Add(item.LastQuoteGenerationParameters.Period);
                hashCode.Add(item.LastQuoteGenerationParameters.ModellingSchema);
                hashCode.Add(item.LastQuoteGenerationParameters.AggregateTrades);
                if (item.LastQuoteGenerationParameters.AggregateTrades)
                {
                    hashCode.Add(item.LastQuoteGenerationParameters.AggregateTradesTime);
                }
            }
            else if (item.LastQuoteGenerationParameters.EnableGeneration == QuoteGenerationParametersGenerationType.UsingGeneralSettings)
            {
                hashCode.Add(item.DomQuoteGenerationParameters.Period);
                hashCode.Add(item.DomQuoteGenerationParameters.ModellingSchema);
                hashCode.Add(item.DomQuoteGenerationParameters.AggregateTrades);
                if (item.DomQuoteGenerationParameters.AggregateTrades)
                {
                    hashCode.Add(item.DomQuoteGenerationParameters.AggregateTradesTime);
                }
            }

            hashCode.Add(item.MarkQuoteGenerationParameters.EnableGeneration);
            // Mark generation adds only period and modelling schema, taken from its own parameters
            // in Custom mode or from the DOM parameters in general-settings mode.
            if (item.MarkQuoteGenerationParameters.EnableGeneration == QuoteGenerationParametersGenerationType.Custom)
            {
                hashCode.Add(item.MarkQuoteGenerationParameters.Period);
                hashCode.Add(item.MarkQuoteGenerationParameters.ModellingSchema);
            }
            else if (item.MarkQuoteGenerationParameters.EnableGeneration == QuoteGenerationParametersGenerationType.UsingGeneralSettings)
            {
                hashCode.Add(item.DomQuoteGenerationParameters.Period);
                hashCode.Add(item.DomQuoteGenerationParameters.ModellingSchema);
            }
        }

        return hashCode.ToHashCode();
    }
}
