/*
 * Registers the application's hotkeys and sends key events to them. InitializeHotkeys fills two
 * lists. Panel-opening entries go into the custom hotkeys container, but only when that container
 * exists. Fixed actions go into the built-in hotkeys list: workspace save, duplicate, fullscreen,
 * paging, locking, DOM resets, history and trading operations. ProcessHotkey tries the built-in
 * list first and falls back to the custom list only when that lookup returns false. Each nested
 * hotkey class overrides Action and acts on the sender plugin, on every plugin of the active
 * workspace, or by sending an application command; most of them wrap that work in a try/catch that
 * logs the exception.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// Application instance
    /// </summary>
    public partial class Application : IHotkeyListener
    {
        #region Fields

        /// <summary>
        /// Group name given to the cancel-all, close-all and flatten hotkeys, so these three share
        /// one group and stay apart from the other built-in hotkeys.
        /// </summary>
        private const string HotkeyGroupName = "Trading operations";

        /// <summary>
        /// May be null. InitializeHotkeys and ProcessHotkey both check it before use, so when it is
        /// null the panel-opening hotkeys do not exist and only the built-in list is used.
        /// </summary>
        private readonly CustomHotkeysContainer customHotkeysContainer;

        /// <summary>
        /// Built-in hotkeys, appended by InitializeHotkeys. ProcessHotkey searches this list before
        /// the custom one, so an entry here takes precedence over a custom entry with the same key.
        /// </summary>
        private readonly List<Hotkey> hotkeys;

        #endregion

        #region Properties

        /// <summary>
        /// Gets <see cref="TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.CustomHotkeysContainer"/>
        /// </summary>
        internal CustomHotkeysContainer CustomHotkeysContainer => this.customHotkeysContainer;

        /// <summary>
        /// Gets <see cref="Hotkeys"/>.<br/>
        /// Application hotkeys
        /// </summary>
        internal List<Hotkey> Hotkeys => this.hotkeys;

        #endregion

        #region Methods

        /// <summary>
        /// Appends to both lists without clearing them first, so each call adds every hotkey again.
        /// It is called once from Initialize, after plugins, the windows manager and the linking
        /// manager have been set up.
        /// </summary>
        private void InitializeHotkeys()
        {
            // Only the block of panel-opening hotkeys depends on the container; the built-in list
            // below is filled whether or not the container exists.
            if (this.CustomHotkeysContainer != null)
            {
                // F1 and F2 use dedicated custom hotkey types for the instrument lookup panel; the
                // F2 type opens the panel with an instrument filter. Their descriptions pass
                // through loc.key so they can be localized.
                this.CustomHotkeysContainer.CustomHotkeys.Add(CustomHotkeysContainer.CreateCustomHotkey(
                    CustomHotkeysType.InstrumentLookupPanel, NativeKey.F1, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.SymbolsLookupPanelName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add(CustomHotkeysContainer.CreateCustomHotkey(CustomHotkeysType.InstrumentLookupPanelWithFilter,
                    NativeKey.F2, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.SymbolsLookupPanelName} window with instrument filter"),
                    null));

                // From F3 on, each entry is a generic open-plugin hotkey built from the panel
                // name. The result is cast to CustomHotkey because it is stored in the same
                // CustomHotkeys list as the F1 and F2 entries.
                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.SymbolCardPanelName, NativeKey.F3, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.SymbolCardPanelName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.AccountsManagerPanelName, NativeKey.F4, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.AccountsManagerPanelName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.TradingPanelName, NativeKey.F5, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.TradingPanelName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.HistoryLookupPanelName, NativeKey.F6, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.HistoryLookupPanelName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.ChartPanelName, NativeKey.F7, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.ChartPanelName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.OneClickToolsPluginName, NativeKey.F8, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.OneClickToolsPluginName} window"), null));


                // This entry and the three after it get NativeKey.None with no modifiers, so they
                // are registered without a key and have only a description until a key is
                // assigned.
                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.AlertsLogPanelName, NativeKey.None, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.AlertsLogPanelName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.TestingStrategyDesktopPluginName, NativeKey.None, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.TestingStrategyDesktopPluginName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.NetVisorDepthOfMarketPluginName, NativeKey.None, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.NetVisorDepthOfMarketPluginName} window"), null));

                this.CustomHotkeysContainer.CustomHotkeys.Add((CustomHotkey)CustomHotkeysContainer.CreateOpenPluginHotkey(Constants.OptionsTablePluginName, NativeKey.None, NativeModifierKeys.None,
                    loc.key($"Open new {Constants.OptionsTablePluginName} window"), null));
            }

            // Ctrl+S sends the save-workspace command. The workspace hotkeys pass their names and
            // descriptions as plain interpolated strings. The DOM reset and history entries
            // further down wrap their names in loc.key.
            this.hotkeys.Add(new HotkeySaveWorkspace(
                new HotkeyInformation(
                    NativeKey.S,
                    NativeModifierKeys.Ctrl,
                    $"{Constants.WorkspacePluginName} - Save workspace",
                    "Save current Workspace")));

            // Ctrl+D duplicates the sender plugin. It acts only when the sender is a plugin; any
            // other sender makes it do nothing.
            this.hotkeys.Add(new HotkeyDuplicatePanel(
                new HotkeyInformation(
                    NativeKey.D,
                    NativeModifierKeys.Ctrl,
                    $"{Constants.WorkspacePluginName} - Duplicate active pannels",
                    $"Duplicate current {Constants.WorkspacePluginName} window; {Constants.ChartPanelName} will be set with another instrument")));

            // F11 toggles fullscreen on the sender plugin. The description carries the slowdown
            // warning shown to the user.
            this.hotkeys.Add(new HotkeyToggleFullscreenMode(
                new HotkeyInformation(
                    NativeKey.F11,
                    NativeModifierKeys.None,
                    $"{Constants.WorkspacePluginName} - Set ON\\OFF fullscreen mode",
                    $"* If your {Constants.WorkspacePluginName} contains MANY open windows, please avoid using fullscreen mode because of possible slowdown.")));

            // F12 is bound to HotkeyToggleAccountNames, whose action flips
            // PrivacySettings.HideAccountName.
            this.hotkeys.Add(new HotkeyToggleAccountNames(
                new HotkeyInformation(
                    NativeKey.F12,
                    NativeModifierKeys.None,
                    "Reset all indicators to their default settings",
                    "")));

            // Ctrl+Space asks every plugin of the active workspace that implements
            // ISupportAutocentering to recenter, whichever panel has focus.
            this.hotkeys.Add(new HotkeyAutocenter(
                new HotkeyInformation(
                    NativeKey.Space,
                    NativeModifierKeys.Ctrl,
                    $"{Constants.OptionsTablePluginName} and {Constants.HeatmapCombinePanelName}  - Autocentering",
                    $"Recenter {Constants.OptionsTablePluginName} or {Constants.HeatmapCombinePanelName} around the mid price" )));

            // The three DOM reset hotkeys start without a key. Each one calls the matching reset
            // method on every active-workspace plugin that implements ISupportDomReset.
            this.hotkeys.Add(new HotkeyResetRecentBidAskCumulativeTradeSize(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    loc.key($"{Constants.OptionsTradingPluginName} and {Constants.NetVisorDepthOfMarketPluginName} - Reset recent aggressive trades"),
                    "")));

            this.hotkeys.Add(new HotkeyResetLiquidityChanges(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    loc.key($"{Constants.OptionsTradingPluginName} - Reset Liquidity col1"),
                    "")));

            this.hotkeys.Add(new HotkeyResetLiquidityNumberOfChanges(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    loc.key($"{Constants.OptionsTradingPluginName} - Reset Liquidity col2"),
                    "")));

            // HotkeyRefreshHistory calls RefreshHistory, and HotkeyReloadHistory below calls
            // ReloadHistory. Both call them on every active-workspace plugin implementing
            // ISupportGlobalRefreshAndReloadHistory, and both start without a key.
            this.hotkeys.Add(new HotkeyRefreshHistory(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    loc.key("Reload history"),
                    "")));   
            
            this.hotkeys.Add(new HotkeyReloadHistory(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    loc.key("Refresh history"),
                    "")));     

            // Ctrl+PageDown and Ctrl+PageUp page the sender's parent plugin. The long description
            // lists the panels that the entry names.
            this.hotkeys.Add(new HotkeyNextPage(
                new HotkeyInformation(
                    NativeKey.PageDown,
                    NativeModifierKeys.Ctrl,
                    $"{Constants.SymbolsLookupPanelName}, {Constants.HistoryLookupPanelName}, {Constants.LogPanelName}, {Constants.AlertsLogPanelName}, {Constants.SessionPanelName}, {Constants.PositionsPanelName}, {Constants.OrdersPanelName}, {Constants.TransactionPanelName} - Go to next page",
                    "")));

            this.hotkeys.Add(new HotkeyPreviousPage(
                new HotkeyInformation(
                    NativeKey.PageUp,
                    NativeModifierKeys.Ctrl,
                    $"{Constants.SymbolsLookupPanelName}, {Constants.HistoryLookupPanelName}, {Constants.LogPanelName}, {Constants.AlertsLogPanelName}, {Constants.SessionPanelName}, {Constants.PositionsPanelName}, {Constants.OrdersPanelName}, {Constants.TransactionPanelName} - Go to previous page",
                    "")));

            // Alt+L sends the lock-workspace command; the description explains what a locked
            // workspace means for the one-click tools.
            this.hotkeys.Add(new HotkeyLockWorkspace(
                new HotkeyInformation(
                    NativeKey.L,
                    NativeModifierKeys.Alt,
                    $"{Constants.WorkspacePluginName} - Lock workspace",
                    $"If workspace is locked - then anyone can sent commands to other instruments via {Constants.OneClickToolsPluginName}")));

            // Locking the whole application starts without a key and logs failures with a
            // dedicated message.
            this.hotkeys.Add(new HotkeyLockApplication(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    $"{Constants.WorkspacePluginName} - Lock {Constants.TradingStationTitle}",
                    string.Empty)));

            // Starts without a key. The action sends the toggle-trading-status command and logs
            // failures with its own message.
            this.hotkeys.Add(new ToggleTradingApplicationHotkey(
                new HotkeyInformation(
                NativeKey.None,
                NativeModifierKeys.None,
                "Switch Demo/Live/Disabled toggle",
                string.Empty)));

            // The three trading hotkeys start without a key and carry HotkeyGroupName. Each one
            // asks for confirmation through ShowTradingHotkeyConfirmation before it runs its bulk
            // operation.
            this.hotkeys.Add(new CancellAllOrders(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    Constants.CancelAll,
                    "Cancel all orders" + Constants.FullStop)
                {
                    GroupName = HotkeyGroupName
                }));

            this.hotkeys.Add(new CloseAllPosition(
                new HotkeyInformation(
                    NativeKey.None,
                    NativeModifierKeys.None,
                    Constants.ClosePositions,
                    "Close all positions" + Constants.FullStop)
                {
                    GroupName = HotkeyGroupName
                }));

            this.hotkeys.Add(new FlattenAll(
               new HotkeyInformation(
                      NativeKey.None,
                    NativeModifierKeys.None,
                    Constants.Flatten,
                    "Cancel all orders and close all positions" + Constants.FullStop)
                {
                    GroupName = HotkeyGroupName
                }));
        }

        /// <summary>
        /// Find action and execute for hotkey
        /// </summary>
        /// <param name="args"></param>
        /// <param name="sender"></param>
        /// <returns></returns>
        public bool ProcessHotkey(NativeKeyEventArgs args, object sender)
        {
            // The || short-circuits, so the custom list is searched only when the built-in lookup
            // returns false. A key bound in both lists therefore runs only the built-in hotkey.
            // The method returns false when neither lookup succeeds, and also when the container
            // is null.
            return this.Hotkeys.TryExecuteHotkey(sender, args)
                   || (this.CustomHotkeysContainer != null && this.CustomHotkeysContainer.CustomHotkeys.TryExecuteHotkey(sender, args));
        }
        #endregion

        #region Nested Types

        /// <summary>
        /// Hotkey to open group of plugins
        /// </summary>
        private class HotkeyOpenPluginsGroup : Hotkey
        {
            /// <summary>
            /// Name of the plugin to open, passed by name to the open-plugin command.
            /// </summary>
            private readonly string pluginName;

            /// <summary>
            /// Parameters given at construction; may be null. Action creates a new set when the
            /// sender has a current symbol and none were given.
            /// </summary>
            private readonly PluginParameters pluginParameters;

            public HotkeyOpenPluginsGroup(string pluginName, PluginParameters pluginParameters,
                HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
                this.pluginName = pluginName;
                this.pluginParameters = pluginParameters;
            }

            public override void Action(object sender)
            {
                // Starts from the stored parameters. A sender without a current symbol leaves them
                // as they are, which may mean null.
                var parameters = this.pluginParameters;
                // Only a sender exposing a current symbol adds an initial-symbol parameter, so the
                // plugin opens with the symbol of the panel the key was pressed in.
                if (sender is ICurrentSymbol currentSymbol)
                {
                    if (parameters == null)
                    {
                        parameters = new PluginParameters();
                    }

                    // Removing before adding leaves only the current symbol under the
                    // initial-symbol name, even when an earlier press already set one.
                    parameters.Remove(Constants.InitialSymbolParamName);
                    parameters.Add(Constants.InitialSymbolParamName, currentSymbol.CurrentSymbol);
                }

                // Opens the plugin through the commands processor. There is no try/catch here, so
                // a failure reaches the caller of Action.
                Instance.CommandsProcessor.ProcessApplicationCommand(
                    new ApplicationCommandOpenPlugin { Name = this.pluginName, Parameters = parameters });
            }
        }

        /// <summary>
        /// Hotkey to save current workspace
        /// </summary>
        private class HotkeySaveWorkspace : Hotkey
        {
            public HotkeySaveWorkspace(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                // Sends the save command directly. There is no try/catch here, so an exception
                // reaches the caller of Action.
                Instance.CommandsProcessor.ProcessApplicationCommand(
                    new ApplicationCommandSaveWorkspace());
            }
        }

        /// <summary>
        /// Hotkey to duplicate \ clone curernt panel
        /// </summary>
        private class HotkeyDuplicatePanel : Hotkey
        {
            public HotkeyDuplicatePanel(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    (sender as Plugins.Plugin)?.DuplicatePanel();
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey to set or exlude fullscreen mode for window
        /// </summary>
        private class HotkeyToggleFullscreenMode : Hotkey
        {
            public HotkeyToggleFullscreenMode(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    var plugin = sender as Plugins.Plugin;

                    // Only a plugin whose window parameters allow the fullscreen button is
                    // toggled; other plugins and non-plugin senders are ignored.
                    if (plugin != null && plugin.PluginInfo.WindowParameters.AllowFullScreenButton)
                    {
                        // Requests the opposite of the plugin's current FullScreenMode, so
                        // pressing twice returns the plugin to its original mode.
                        Instance.SendCommand(new ApplicationCommandSetFullScreenMode()
                        {
                            Plugin = plugin,
                            Fullscreen = !plugin.FullScreenMode
                        });
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey to toggle between full and partial mode for account names
        /// </summary>
        private class HotkeyToggleAccountNames : Hotkey
        {
            public HotkeyToggleAccountNames(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    // Flips the shared privacy flag; the sender is not used.
                    Instance.PrivacySettings.HideAccountName = !Instance.PrivacySettings.HideAccountName;
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey to autocenter \ re-center plugins
        /// </summary>
        private class HotkeyAutocenter : Hotkey
        {
            public HotkeyAutocenter(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    // Runs over all plugins of the active workspace, not just the sender. An
                    // exception from one plugin ends the loop for the rest and is logged.
                    foreach (var plugin in Instance.WindowsManager.ActiveWorkspace.Plugins)
                    {
                        var autocenteringPlugin = plugin as ISupportAutocentering;
                        // Plugins without ISupportAutocentering give null from the as-cast and are
                        // skipped.
                        autocenteringPlugin?.Autocenter();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey to manualy reset recent bid\ask cumulative trade size
        /// </summary>
        private class HotkeyResetRecentBidAskCumulativeTradeSize : Hotkey
        {
            public HotkeyResetRecentBidAskCumulativeTradeSize(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    // Same pattern as autocentering: each active-workspace plugin with
                    // ISupportDomReset resets its recent cumulative bid/ask trade size. An
                    // exception stops the loop.
                    foreach (var plugin in Instance.WindowsManager.ActiveWorkspace.Plugins)
                    {
                        var resetDomPlugin = plugin as ISupportDomReset;
                        resetDomPlugin?.ResetRecentBidAskCumulativeTradeSize();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey to manualy reset Liquidity Changes column
        /// </summary>
        private class HotkeyResetLiquidityChanges : Hotkey
        {
            public HotkeyResetLiquidityChanges(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    foreach (var plugin in Instance.WindowsManager.ActiveWorkspace.Plugins)
                    {
                        var resetDomPlugin = plugin as ISupportDomReset;
                        // Resets only the liquidity changes column, through the same
                        // ISupportDomReset check.
                        resetDomPlugin?.ResetLiquidityChanges();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey to manualy reset Liquidity Number of Changes column
        /// </summary>
        private class HotkeyResetLiquidityNumberOfChanges : Hotkey
        {
            public HotkeyResetLiquidityNumberOfChanges(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    foreach (var plugin in Instance.WindowsManager.ActiveWorkspace.Plugins)
                    {
                        var resetDomPlugin = plugin as ISupportDomReset;
                        // Resets only the liquidity number-of-changes column, through the same
                        // ISupportDomReset check.
                        resetDomPlugin?.ResetLiquidityNumberOfChanges();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }


        /// <summary>
        /// Refresh History
        /// </summary>
        private class HotkeyRefreshHistory : Hotkey
        {
            public HotkeyRefreshHistory(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    foreach (var plugin in Instance.WindowsManager.ActiveWorkspace.Plugins)
                    {
                        var refreshPlugin = plugin as ISupportGlobalRefreshAndReloadHistory;
                        // Plugins without ISupportGlobalRefreshAndReloadHistory are skipped. An
                        // exception stops the loop for the remaining plugins and is logged.
                        refreshPlugin?.RefreshHistory();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Reload History
        /// </summary>
        private class HotkeyReloadHistory : Hotkey
        {
            public HotkeyReloadHistory(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    foreach (var plugin in Instance.WindowsManager.ActiveWorkspace.Plugins)
                    {
                        var reloadPlugin = plugin as ISupportGlobalRefreshAndReloadHistory;
                        // Calls ReloadHistory instead of RefreshHistory. Otherwise it follows the
                        // same loop and skip rules as the refresh hotkey.
                        reloadPlugin?.ReloadHistory();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }


        /// <summary>
        /// Hotkey for switching to next page
        /// </summary>
        private class HotkeyNextPage : Hotkey
        {
            public HotkeyNextPage(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    var pluginSender = sender as IPlugin;

                    if (pluginSender != null)
                    {
                        // Paging goes to the sender's ParentPlugin, not to the sender itself.
                        // Nothing happens when that parent does not implement ISupportPaging.
                        var pagingPluginBehavior = pluginSender.ParentPlugin as ISupportPaging;
                        pagingPluginBehavior?.MoveNext();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey for switching to previous page
        /// </summary>
        private class HotkeyPreviousPage : Hotkey
        {
            public HotkeyPreviousPage(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    var pluginSender = sender as IPlugin;

                    if (pluginSender != null)
                    {
                        // Mirrors the next-page hotkey but calls MovePrevious.
                        var pagingPluginBehavior = pluginSender.ParentPlugin as ISupportPaging;
                        pagingPluginBehavior?.MovePrevious();
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Hotkey for locking workspace
        /// </summary>
        private class HotkeyLockWorkspace : Hotkey
        {
            public HotkeyLockWorkspace(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                // Sent through SendCommand without a try/catch, so a failing command reaches the
                // caller of Action.
                Instance.SendCommand(new ApplicationCommandLockWorkspace());
            }
        }

        /// <summary>
        /// Hotkey for locking application
        /// </summary>
        private class HotkeyLockApplication : Hotkey
        {
            public HotkeyLockApplication(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    Instance.CommandsProcessor.ProcessApplicationCommand(
                                            new ApplicationCommandLockApplication());
                }
                catch (Exception exception)
                {
                    // Logged with the lock-terminal error text, so this failure can be told apart
                    // from the other hotkeys' logged errors.
                    Core.Instance.Loggers.Log(exception, Strings.LockTerminalHotkeyErrorEx);
                }
            }
        }


        public class ToggleTradingApplicationHotkey : Hotkey
        {
            public ToggleTradingApplicationHotkey(HotkeyInformation hotkeyInfo)
                : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                try
                {
                    // Sends the toggle command through the commands processor; what is toggled is
                    // decided by the command handler.
                    Instance.CommandsProcessor.ProcessApplicationCommand(
                                            new ApplicationCommandToggleTradingStatus());
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception, Strings.ToggleTradingApplicationHotkeyErrorEx);
                }
            }
        }

        public class CancellAllOrders : Hotkey
        {
            public CancellAllOrders(HotkeyInformation hotkeyInformation) : base(hotkeyInformation)
            { }

            public override void Action(object sender)
            {
                // The caption is localized in the message-box group before it is shown.
                var text = Strings.CancelAllOrdersCaption;

                // ShowTradingHotkeyConfirmation either shows a Yes/No box or, when confirmation is
                // off, calls the callback with Yes at once.
                Instance.ShowTradingHotkeyConfirmation(loc._(text, null, Constants.MessageBoxLocalizationGroup),
                    result =>
                    {
                        if (result == MessageBoxResult.Yes)
                        {
                            // Only Yes runs the cancel. It runs on a thread-pool task so the
                            // callback returns at once. GetType() is the hotkey instance's type,
                            // so its full name is passed to CancelOrders.
                            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(GetType().ToString()));
                        }
                    },
                    Constants.ConfirmTradingHotkeysSetting);
            }
        }

        public class CloseAllPosition : Hotkey
        {
            public CloseAllPosition(HotkeyInformation hotkeyInformation) : base(hotkeyInformation)
            { }

            public override void Action(object sender)
            {
                var text = Strings.ClosePositionsCaption;
                Instance.ShowTradingHotkeyConfirmation(loc._(text, null, Constants.MessageBoxLocalizationGroup),
                    result =>
                    {
                        if (result == MessageBoxResult.Yes)
                        {
                            // Same confirmation flow as cancel-all. Yes closes all positions on a
                            // thread-pool task and passes this class's type name.
                            Task.Run(() => Core.Instance.AdvancedTradingOperations.ClosePositions(GetType().ToString()));
                        }
                    },
                    Constants.ConfirmTradingHotkeysSetting);
            }
        }

        public class FlattenAll : Hotkey
        {
            public FlattenAll(HotkeyInformation hotkeyInformation) : base(hotkeyInformation)
            { }

            public override void Action(object sender)
            {
                var text = Strings.FlattenCaption;
                Instance.ShowTradingHotkeyConfirmation(loc._(text, null, Constants.MessageBoxLocalizationGroup),
                    result =>
                    {
                        if (result == MessageBoxResult.Yes)
                        {
                            // Same flow again. Flatten cancels all orders and closes all positions
                            // in one call, started on a thread-pool task after Yes.
                            Task.Run(() => Core.Instance.AdvancedTradingOperations.Flatten(GetType().ToString()));
                        }
                    },
                    Constants.ConfirmTradingHotkeysSetting);
            }
        }
        #endregion
    }
}
