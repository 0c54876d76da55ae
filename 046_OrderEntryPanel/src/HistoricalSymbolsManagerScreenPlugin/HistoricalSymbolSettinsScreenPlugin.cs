/*
 * Dialog that edits an existing historical symbol or creates a new one through a settings
 * container backed by a MessageHistoricalSymbolWrapper. Initialize must run before Populate, which
 * reads the "PARAMETER" entry: a HistoricalSymbol there is wrapped for editing, otherwise the
 * wrapper's default is used. "Get from real symbol" opens the symbols lookup with a filter and a
 * callback, and the callback loads the chosen symbol in the background and swaps its settings into
 * the container. Save serializes the wrapper to XML and loads it into the edited symbol, or into a
 * new one that is added to Core, then closes the window while keeping it cached.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace HistoricalSymbolsManagerScreenPlugin
{
    public sealed class HistoricalSymbolSettinsScreenPlugin : Plugin
    {
        private ButtonViewController fromRealSymbolButtonViewController;
        private SettingItemContainerViewController settingsContainer;
        private ButtonViewController applyButtonViewController;
        private ButtonViewController cancelButtonViewController;
        private MessageHistoricalSymbolWrapper messageHistoricalSymbolWrapper;
        private HistoricalSymbol historicalSymbol;
        private SymbolLookupViewControllerFiltration symbollookupFiltration;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "HistoricalSymbolSettinsScreenPlugin",
                Title = loc.key("Symbol settings"),
                FolderName = "HistoricalSymbolsManagerScreenPlugin",
                TemplateName = "historicalSymbolSettingsLayout.html",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    ResizeMode = NativeResizeMode.NoResize,
                    CachingBehavior = CachingBehavior.Share,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Center
                }
            };
        }

        public override Size DefaultSize
        {
            get
            {
                return new Size(346, 471);
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            // Exclusion mode keeps the listed symbol types and connection types out of the lookup
            // results.
            this.symbollookupFiltration = new SymbolLookupViewControllerFiltration()
            {
                FiltrationType = SymbolLookupViewControllerFiltrationType.Exclusion,
                SymbolTypelist = new List<SymbolType> { SymbolType.Forex, SymbolType.Option },
                ConnectionTypelist = new List<ConnectionType> { ConnectionType.Virtual, ConnectionType.Backtesting, ConnectionType.GenericBacktesting },
            };

            fromRealSymbolButtonViewController = new ButtonViewController(Window.Browser, "settings_from_real_symbol");
            fromRealSymbolButtonViewController.Initialize();
            fromRealSymbolButtonViewController.Click += this.FromRealSymbolButtonViewController_Click;

            this.settingsContainer = new SettingItemContainerViewController(Window.Browser, "settings_container");
            this.settingsContainer.PendingForApplyingItemsChanged += SettingsContainer_NeedToApplyManuallyItemsChanged;
            this.settingsContainer.ValueChanged += this.Container_ValueChanged;
            this.settingsContainer.OwnerPlugin = this;

            this.applyButtonViewController = new ButtonViewController(Window.Browser, "apply");
            this.applyButtonViewController.Initialize();
            this.applyButtonViewController.Click += this.ApplyButtonViewController_Click;

            this.cancelButtonViewController = new ButtonViewController(Window.Browser, "cancel");
            this.cancelButtonViewController.Initialize();
            this.cancelButtonViewController.Click += this.CancelButtonViewController_Click;
        }

        public override void Populate(PluginParameters pluginParams = null)
        {
            base.Populate(pluginParams);

            // Reset on every Populate because the window is cached and reused, so a later open
            // without a parameter does not save over the symbol from an earlier open.
            this.historicalSymbol = null;
            var symbol = pluginParams?.GetParam("PARAMETER") as HistoricalSymbol;
            if (symbol != null)
            {
                this.historicalSymbol = symbol;
                this.messageHistoricalSymbolWrapper = new MessageHistoricalSymbolWrapper(symbol);
                // When editing, Save stays disabled until the container reports pending manual
                // items.
                this.applyButtonViewController.Enabled = false;
            }
            else
            {
                this.messageHistoricalSymbolWrapper = MessageHistoricalSymbolWrapper.GetDefault;
                // For a new symbol, Save is enabled at once so the default settings can be saved
                // unchanged.
                this.applyButtonViewController.Enabled = true;
            }

            this.settingsContainer.Settings = this.messageHistoricalSymbolWrapper.Settings;
            this.settingsContainer.Populate();
        }

        public override void Localize()
        {
            base.Localize();

            fromRealSymbolButtonViewController.Text = loc._("GET FROM REAL SYMBOL");
            applyButtonViewController.Text = loc._("SAVE");
            cancelButtonViewController.Text = loc._("CANCEL");
        }

        private void FromRealSymbolButtonViewController_Click(object sender, EventArgs e)
        {
            this.Window.InvokeAsync(() =>
            {
                var callback = new Action<IList<Symbol>>((symbols) =>
                {
                    // Only the first selected symbol is used, and a null or empty selection
                    // returns without changing anything.
                    var anySymbol = symbols?.FirstOrDefault(); // a not-hs
                    if (anySymbol is null)
                    {
                        return;
                    }

                    // The symbol is fetched on a background task, and the wrapper swap and the
                    // Save enabling below also run from that task.
                    _ = Task.Factory.StartNew(() =>
                     {
                         var symb = Core.Instance.GetSymbol(new GetSymbolRequestParameters
                         {
                             SymbolId = anySymbol.Id
                         }, anySymbol.ConnectionId);

                         // The new wrapper replaces the old one, so any edits made before the copy
                         // are dropped.
                         this.messageHistoricalSymbolWrapper = new MessageHistoricalSymbolWrapper(symb);

                         this.settingsContainer.Settings = this.messageHistoricalSymbolWrapper.Settings;

                         // Save is enabled even when editing, so the copied settings can be
                         // stored.
                         this.applyButtonViewController.Enabled = true;
                     });
                });

                var mainWindow = Window.Bounds;
                // Starts at the centre of this window, then moves up by 205. For example, with Top
                // 100 and Height 471 the centre Y is 100 + 235 = 335, and the final Y is 130.
                var position = new Point(mainWindow.Left + (mainWindow.Width / 2), mainWindow.Top + (mainWindow.Height / 2));
                position.Y -= 410 / 2;

                var p = new PluginParameters()
                    .Add("CALLBACK", callback)
                    .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.Manual)
                    .Add("POSITION", position)
                    .Add("SearchRequest", string.Empty)
                    .Add("Filtration", this.symbollookupFiltration);

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "SymbolsLookupPlugin",
                    Parameters = p
                });

                return true;
            });
        }

        private void SettingsContainer_NeedToApplyManuallyItemsChanged()
        {
            // Save is enabled only while at least one manually applied item is pending, so a count
            // of zero disables it.
            this.applyButtonViewController.Enabled = this.settingsContainer.PendingForApplyingItems.Count > 0;
        }

        private void Container_ValueChanged(ViewController viewController)
        {
            if (viewController is SettingItemViewController settingItemViewController)
            {
                // Each change passes a list holding only the changed item to the wrapper's
                // Settings setter, not the whole settings set.
                this.messageHistoricalSymbolWrapper.Settings = new List<SettingItem> { settingItemViewController.SettingItem };
            }
        }

        private void ApplyButtonViewController_Click(object sender, EventArgs e)
        {
            // This runs before the wrapper is serialized below, and the null-conditional call
            // skips it if the container was never created.
            this.settingsContainer?.ApplyChangesForManualItems(false);

            if (this.historicalSymbol != null)
            {
                // The existing symbol is updated in place from the wrapper's XML, and the
                // DeserializationInfo factory yields new HistoricalSymbol instances.
                this.historicalSymbol.FromXElement(this.messageHistoricalSymbolWrapper.ToXElement(), new DeserializationInfo(_ => new HistoricalSymbol()));
            }
            else
            {
                var hs = new HistoricalSymbol();
                hs.FromXElement(this.messageHistoricalSymbolWrapper.ToXElement(), new DeserializationInfo(_ => new HistoricalSymbol()));
                // The new symbol is kept in the field before it is registered with Core.
                this.historicalSymbol = hs;
                Core.Instance.AddHistoricalSymbol(this.historicalSymbol);
            }

            // KeepCache keeps the window for reuse, and Populate resets its state on the next
            // open.
            this.Window.Close(PluginClosingContext.KeepCache);
        }

        private void CancelButtonViewController_Click(object sender, EventArgs e)
        {
            // Cancel closes without applying pending items or touching the symbol.
            this.Window.Close(PluginClosingContext.KeepCache);
        }
    }
}
