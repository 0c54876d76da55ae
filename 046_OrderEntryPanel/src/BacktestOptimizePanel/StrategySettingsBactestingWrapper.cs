/*
 * Builds a strategy's setting list for one backtesting environment. Symbol and account settings
 * become selectors over the environment's visible symbols and their quoting currencies, and other
 * settings are copied as they are. ResetSettings rebuilds the list for a new environment or
 * strategy and keeps earlier values by name. Settings returns copies and writes incoming values
 * onto items with matching names. The list starts empty, so Settings holds nothing until
 * ResetSettings has run.
 */
using SimulationEnvironmentControls.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace BacktestOptimizePanel
{
    internal sealed class StrategySettingsBactestingWrapper : ICustomizable
    {
        private List<SettingItem> selectedStrategySettings;
        public IList<SettingItem> Settings
        {
            // Returns copies so that callers can't change the stored items directly.
            get
            {
                return selectedStrategySettings?.Select(s => s.GetCopy()).ToList();
            }
            set
            {
                if (selectedStrategySettings == null)
                {
                    return;
                }
                // Incoming settings whose name has no match are ignored, and no items are added.
                foreach (var setting in value)
                {
                    SettingItem settingToApply = selectedStrategySettings.GetItemByName(setting.Name);
                    if (settingToApply != null)
                    {
                        settingToApply.Value = setting.Value;
                    }
                }
            }
        }
        public StrategySettingsBactestingWrapper()
        {
            selectedStrategySettings = new List<SettingItem>();
        }

        /// <summary>
        /// Values from the current list are carried onto new items with the same name; a null value
        /// is skipped, so the new item keeps its default. Because the selector names are built the
        /// same way each time, a chosen symbol or account survives a reset.
        /// </summary>
        public void ResetSettings(BacktestingEnvironment backtestingEnvironment, StrategyInfo strategyInfo)
        {
            var newSettings = CreateSettings(backtestingEnvironment, strategyInfo);
            if (selectedStrategySettings != null && selectedStrategySettings.Count > 0)
            {
                foreach (var settingToKeep in selectedStrategySettings)
                {
                    SettingItem backtestingSetting = newSettings.GetItemByName(settingToKeep.Name);
                    if (backtestingSetting != null && settingToKeep.Value != null)
                    {
                        backtestingSetting.Value = settingToKeep.Value;
                    }
                }
            }
            selectedStrategySettings = newSettings;
        }
        private static List<SettingItem> CreateSettings(BacktestingEnvironment backtestingEnvironment, StrategyInfo strategyInfo)
        {
            List<SettingItem> settings = new List<SettingItem>();
            // With no strategy the result is empty, and ResetSettings then replaces every current
            // setting with that empty list.
            if (strategyInfo == null)
            {
                return settings;
            }
            // Symbols that are null or hidden are left out of both the symbol and the account
            // choices.
            var symbolItems = backtestingEnvironment.SymbolItems.Where(s => s.Symbol != null && s.Symbol.State != BusinessObjectState.Hidden);
            string[] connectionIds = symbolItems?.Select(x => x.Symbol.ConnectionId)?.Distinct()?.ToArray() ?? Array.Empty<string>();
            List<SelectItem> symbols = symbolItems?.Select(si =>
            {
                // The connection name is appended only when symbols come from more than one
                // connection and that connection is found. For example, symbol X on connection C1
                // shows as "X (C1)" when a second connection is present and as "X" otherwise.
                var connectionName = connectionIds.Length <= 1 || Core.Instance.Connections[si.Symbol.ConnectionId] is not Connection connection
                    ? si.Symbol.Name
                    : si.Symbol.Name + " (" + connection.Name + ")";
                return new SelectItem(connectionName, si.UniqueId);
            }).ToList();
            // Accounts come from the distinct quoting currencies of the symbols. Each one is keyed
            // by connection id and currency id joined with an underscore, for example "c1_a".
            List<SelectItem> accounts = symbolItems?.Select(si => si.Symbol.QuotingCurrency).Where(a => a != null).Distinct()
                .Select(a =>
                {
                    var accountName = (connectionIds.Length <= 1 || Core.Instance.Connections[a.ConnectionId] is not Connection connection)
                        ? "Account (" + a.Name + ")"
                        : $"Account ({a.Name} - {connection.Name})";
                    return new SelectItem(accountName, a.ConnectionId + "_" + a.Id);
                }).ToList() ?? new List<SelectItem>();
            foreach (var set in strategyInfo.Settings)
            {
                SettingItem setItem;
                // A symbol setting is replaced by a selector named "Symbol_" plus the original
                // name. It defaults to the first symbol and is disabled when there are none.
                if (set is SettingItemSymbol)
                {
                    setItem = new SettingItemSelectorLocalized("Symbol_" + set.Name, symbols.FirstOrDefault(), symbols)
                    {
                        Text = set.Text,
                        SortIndex = set.SortIndex,
                        Enabled = symbols.Any()
                    };
                }
                else if (set is SettingItemAccount)
                {
                    setItem = new SettingItemSelectorLocalized("Account_" + set.Name, accounts.FirstOrDefault(), accounts)
                    {
                        Text = set.Text,
                        SortIndex = set.SortIndex,
                        Enabled = accounts.Any()
                    };
                }
                else
                {
                    setItem = set;
                }

                // Works on a copy, so clearing the separator group or applying values later
                // doesn't change the strategy's own setting objects.
                SettingItem setItemCopy = setItem.GetCopy();
                // Items in the "InputParameters" separator group lose that group, so they are
                // listed without it.
                if (setItemCopy.SeparatorGroup != null &&
                    setItemCopy.SeparatorGroup.Key == "InputParameters")
                {
                    setItemCopy.SeparatorGroup = null;
                }

                settings.Add(setItemCopy);
            }
            return settings;
        }
    }
}
