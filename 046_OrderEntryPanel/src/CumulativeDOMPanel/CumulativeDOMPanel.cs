/*
 * Shows the aggregated order book of one selected symbol inside the panel's embedded browser by
 * handing JSON snapshots to page script. Initialize binds a symbol lookup and a switcher button to
 * browser elements. Choosing a symbol moves the Level2 subscription to the new symbol and sends a
 * snapshot flagged as a new symbol. The async timer and button clicks send ordinary snapshots.
 * CurrentSymbol reads and writes the lookup's selection, so the lookup must exist before a symbol
 * is set, and Dispose detaches every handler attached here before releasing the controllers.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace CumulativeDOMPanel
{
    public sealed class CumulativeDOMPanel : Plugin
    {
        /// <summary>
        /// Element id passed to the button controller; the same controller's checked state is what
        /// the ShowVolumes setting saves and restores.
        /// </summary>
        private const string SHOW_OE_BUTTON = "showOe";

        private SymbolLookupViewController symbolController;
        private ButtonViewController volumesButtonViewController;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "CumulativeDOMPanel",
                Title = "Cumulative DOM",
                Group = PluginGroup.DepthOfMarket,
                ShortName = "CuD",
                SortIndex = 10,
                AllowSettings = false,
                CustomProperties = new Dictionary<string, object> {
                    { "SelectionMode", SelectionMode.AvailableSelect },
                    { PluginInfo.Const.ALLOW_MANUAL_CREATION, true }
                }
            };
        }

        public static List<Hotkey> Hotkeys { get; } = new List<Hotkey> { new RestoreChartZoomHotkey() };

        private JsonSerializerSettings jsonSettings;
        /// <summary>
        /// Symbol that currently holds this panel's NewLevel2 subscription, kept so the handler can
        /// be detached from it on the next selection change or in Dispose.
        /// </summary>
        private Symbol prevSymbol;

        public override Symbol CurrentSymbol
        {
            get => symbolController?.SelectedSymbol;
            // The lookup is used without a null check, so setting a symbol requires Initialize to
            // have run first.
            set => symbolController.SelectedSymbol = value;
        }

        public override Size DefaultSize => new Size(this.UnitSize.Width * 2, this.UnitSize.Height);

        public override void Initialize()
        {
            base.Initialize();

            InitializeSymbolController();
            InitializeVolumesControl();

            jsonSettings = new JsonSerializerSettings { StringEscapeHandling = StringEscapeHandling.EscapeHtml };

            this.CustomPluginTitle = new SymbolInPluginTitle(this);
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            if (symbolController != null)
            {
                symbolController.Populate();
                // If no selection survived population, fall back to the first symbol Core knows
                // about; with no symbols this stays null and RefreshData sends nothing.
                if (this.CurrentSymbol == null)
                {
                    this.CurrentSymbol = Core.Instance.Symbols.FirstOrDefault();
                }
            }
        }

        private void RefreshData(bool newSymbol = false)
        {
            if (this.CurrentSymbol == null)
                return;

            var domAggregatedQuote = this.CurrentSymbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(null);
            // A NaN last price becomes JSON null rather than a NaN text.
            string symbolLastString = double.IsNaN(this.CurrentSymbol.Last) ? null : this.CurrentSymbol.Last.ToString();
            // The anonymous property names become the JSON keys the page receives: symbolTickSize,
            // newSymbol, symbolLast, asks and bids; newSymbol is true only when called from a
            // symbol change.
            string json = JsonConvert.SerializeObject(new { symbolTickSize = this.CurrentSymbol.TickSize, newSymbol, symbolLast = symbolLastString, asks = domAggregatedQuote.Asks, bids = domAggregatedQuote.Bids }, jsonSettings);

            // The snapshot is queued as the script call RefreshData(json), where the JSON text
            // serves directly as a JavaScript object literal argument.
            this.Window.Browser.UpdateHtml("", HtmlAction.AddToEvaluateScriptQueue, $"RefreshData({json})");
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var list = base.Settings;
                if (volumesButtonViewController != null)
                {
                    // The switcher's checked state is saved under the key ShowVolumes and read
                    // back by the setter below.
                    list.Add(new SettingItemBoolean("ShowVolumes", volumesButtonViewController.Checked, 0)
                    {
                        Text = loc._("Show volumes")
                    });
                }
                return list;
            }
            set
            {
                base.Settings = value;
                var settings = new SettingsHolder(value);

                if (volumesButtonViewController != null && settings.TryGetValue("ShowVolumes", out SettingItem showVolume))
                {
                    // The cast expects a bool value; any other type stored under ShowVolumes
                    // throws here.
                    volumesButtonViewController.Checked = (bool)showVolume.Value;
                }
            }
        }

        private void InitializeSymbolController()
        {
            this.symbolController = new SymbolLookupViewController(this.Window.Browser, "symbol_lookup");
            this.symbolController.Initialize();
            this.symbolController.ValueChanged += SymbolController_ValueChanged;
        }

        protected void InitializeVolumesControl()
        {
            this.volumesButtonViewController = new ButtonViewController(this.Window.Browser, SHOW_OE_BUTTON);
            this.volumesButtonViewController.Initialize();
            this.volumesButtonViewController.Behavior = ButtonViewControllerBehavior.Switcher;
            this.volumesButtonViewController.Click += VolumesBtnController_Click;
        }

        private void VolumesBtnController_Click(object sender, EventArgs e)
        {
            this.RefreshData();
        }

        protected void SymbolController_ValueChanged(ViewController viewController)
        {
            // Detach from the old symbol first so that at most one symbol feeds this panel's
            // Level2 handler at a time.
            if (prevSymbol != null)
            {
                prevSymbol.NewLevel2 -= PrevSymbol_NewLevel2;
            }
            if (symbolController.SelectedSymbol != null)
            {
                prevSymbol = symbolController.SelectedSymbol;
                prevSymbol.NewLevel2 += PrevSymbol_NewLevel2;
            }
            else
            {
                prevSymbol = null;
            }

            // True tells the page that the snapshot belongs to a different symbol than the
            // previous one.
            this.RefreshData(true);
            this.UpdateTitle();
        }

        private void PrevSymbol_NewLevel2(Symbol symbol, Level2Quote level2, DOMQuote dom)
        {
        }

        private int delayCounter = 0;

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            // After a refresh, the next five timer calls only count down, so one snapshot is sent
            // per six calls. With the counter at 0 a call refreshes and sets 5, calls two to six
            // bring it back to 0, and the seventh call refreshes again.
            if (delayCounter > 0)
            {
                delayCounter--;
                return;
            }

            this.RefreshData();
            delayCounter = 5;
        }

        public override void Dispose()
        {
            if (this.symbolController != null)
            {
                this.symbolController.ValueChanged -= SymbolController_ValueChanged;
                this.symbolController.Dispose();
            }

            if (this.prevSymbol != null)
            {
                this.prevSymbol.NewLevel2 -= PrevSymbol_NewLevel2;
                this.prevSymbol = null;
            }

            if (this.volumesButtonViewController != null)
            {
                this.volumesButtonViewController.Click -= VolumesBtnController_Click;
                this.volumesButtonViewController.Dispose();
            }

            base.Dispose();
        }

        private class RestoreChartZoomHotkey : Hotkey
        {
            /// <summary>
            /// Ctrl+Home triggers this hotkey.
            /// </summary>
            public RestoreChartZoomHotkey() : base(new HotkeyInformation(NativeKey.Home, NativeModifierKeys.Ctrl, loc.key("Restore zoom"), "CUD_RESTORE_ZOOM")) { }

            public override void Action(object sender)
            {
                // Invocations whose sender is not a Cumulative DOM panel are ignored, since the
                // script call needs that panel's browser.
                if (!(sender is CumulativeDOMPanel panel))
                    return;

                panel.Window.Browser.UpdateHtml("", HtmlAction.AddToEvaluateScriptQueue, $"RestoreZoom()");
            }
        }
    }
}
