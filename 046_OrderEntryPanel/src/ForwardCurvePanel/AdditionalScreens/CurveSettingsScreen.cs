/*
 * Shows a settings dialog for one forward curve root. The caller passes a CurveSettings object and
 * an optional callback through Populate, which fills read-only root and connection labels, the
 * spot symbol lookup and the fair price checkbox. Apply writes the two editable values back into
 * that same object, invokes the callback with it and closes the window, while Close only closes. A
 * timer override fills an empty spot symbol from the root's first expiration. Initialize must run
 * before Populate, because Populate writes into the controllers that Initialize creates.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ForwardCurvePanel.AdditionalScreens
{
    public class CurveSettingsScreen : Plugin
    {
        private const string ROOT_NAME_ID = "rootname";
        private const string ROOT_CONNECTION_ID = "rootconnection";
        private const string SPOT_SYMBOL_LOOKUP_ID = "spot_symbol_lookup";
        private const string SHOW_FAIR_PRICE_ID = "show_fair_price_checkbox";

        private const string APPLY_BUTTON_ID = "apply";
        private const string CANCEL_BUTTON_ID = "cancel";

        private LabelViewController rootNameTextBox;
        private LabelViewController rootConnectionTextBox;
        private SymbolLookupViewController spotSymbolLookupViewController;
        private CheckBoxViewController showFairPriceCheckBox;
        private ButtonViewController applyButton;
        private ButtonViewController cancelButton;

        /// <summary>
        /// Holds the caller's object from Populate by reference, so Apply's changes reach the
        /// caller even without a callback.
        /// </summary>
        private CurveSettings curveSettings;
        /// <summary>
        /// Optional notification run on Apply, reset on each Populate so that a callback from an
        /// earlier population is not reused.
        /// </summary>
        private Action<CurveSettings> callback;

        /// <summary>
        /// Hides the base GetInfo to describe this window: built from the HTML template, centered
        /// on its parent, not cached, resizable, and shown with a header and a taskbar entry.
        /// </summary>
        public static new PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "CurveSettingsScreen",
                TemplateName = "CurveSettingsScreen.html",
                FolderName = "ForwardCurvePanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ParentCenter,
                    CachingBehavior = CachingBehavior.NoCache,
                    ResizeMode = NativeResizeMode.AllDirections,
                    WindowBehavior = NativeWindowBehavior.Normal,
                    ShowInTaskbar = true,
                    HeaderVisible = true
                }
            };
        }

        public override Size DefaultSize
        {
            get
            {
                return new Size(251, 234);
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            this.rootNameTextBox = new LabelViewController(this.Window.Browser, ROOT_NAME_ID);
            this.rootNameTextBox.Initialize();
            this.rootNameTextBox.Populate();
            // Root and connection are display-only, and their text comes from Populate.
            this.rootNameTextBox.Enabled = false;

            this.rootConnectionTextBox = new LabelViewController(this.Window.Browser, ROOT_CONNECTION_ID);
            this.rootConnectionTextBox.Initialize();
            this.rootConnectionTextBox.Populate();
            this.rootConnectionTextBox.Enabled = false;

            this.spotSymbolLookupViewController = new SymbolLookupViewController(this.Window.Browser, SPOT_SYMBOL_LOOKUP_ID);
            this.spotSymbolLookupViewController.Initialize();

            this.showFairPriceCheckBox = new CheckBoxViewController(this.Window.Browser, SHOW_FAIR_PRICE_ID);
            this.showFairPriceCheckBox.Initialize();
            this.showFairPriceCheckBox.Populate();

            this.applyButton = new ButtonViewController(this.Window.Browser, APPLY_BUTTON_ID);
            this.applyButton.Initialize();
            this.applyButton.Click += this.ApplyButton_Click;

            this.cancelButton = new ButtonViewController(this.Window.Browser, CANCEL_BUTTON_ID);
            this.cancelButton.Initialize();
            this.cancelButton.Click += this.CancelButton_Click;
        }

        /// <summary>
        /// Reads the controls at click time, so the callback receives any edits made since
        /// Populate, including a symbol filled in by OnAsyncTimer.
        /// </summary>
        private void ApplyButton_Click(object sender, EventArgs e)
        {
            this.curveSettings.SpotSymbol = this.spotSymbolLookupViewController.SelectedSymbol;
            curveSettings.ShowFairPrice = showFairPriceCheckBox.Checked;

            this.callback?.Invoke(curveSettings);
            this.Window.Close();
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            this.Window.Close();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Settings arrive under "PARAMETER" and the callback under "CALLBACK". When args or
            // the settings are missing, both fields are cleared and the controls keep their
            // previous contents.
            CurveSettings settings = args?.GetParam("PARAMETER") as CurveSettings;
            if (settings != null)
            {
                this.curveSettings = settings;

                this.rootNameTextBox.Text = settings.Root;

                // The label shows the connection's name, or is blanked when no connection comes
                // back for ConnectionID.
                Connection connection = Core.Instance.Connections[settings.ConnectionID];
                if (connection != null)
                {
                    this.rootConnectionTextBox.Text = connection.Name;
                }
                else
                {
                    this.rootConnectionTextBox.Text = string.Empty;
                }

                // A control that the settings disallow is hidden but still loaded, so Apply writes
                // back the value loaded here unless the timer fills an empty symbol.
                this.spotSymbolLookupViewController.Visible = settings.AllowSpotSymbol;
                this.spotSymbolLookupViewController.SelectedSymbol = settings.SpotSymbol;
                this.showFairPriceCheckBox.Visible = settings.AllowFairPrice;
                this.showFairPriceCheckBox.Checked = settings.ShowFairPrice;

                Action<CurveSettings> callback = args?.GetParam("CALLBACK") as Action<CurveSettings>;
                if (callback != null)
                {
                    this.callback = callback;
                }
                else
                {
                    this.callback = null;
                }

                // For example, a root of "ABC" gives the title "ABC Settings", with the suffix
                // translated.
                CustomTitle = settings.Root + loc._(" Settings");
            }
            else
            {
                this.curveSettings = null;
                this.callback = null;
            }
        }

        public override void Localize()
        {
            base.Localize();

            this.applyButton.Text = loc._("Apply");
            this.cancelButton.Text = loc._("Close");
        }

        /// <summary>
        /// Each condition guards the access after it, so nothing happens while no settings, root
        /// item or expiration exists. Once a symbol is selected, later ticks leave it alone.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            if (this.spotSymbolLookupViewController.SelectedSymbol == null
                && this.curveSettings != null
                && this.curveSettings.RootItem != null
                && this.curveSettings.RootItem.ExpDates.Count > 0
                && this.curveSettings.RootItem.ExpDates[0].SpotSymbol != null)
            {
                this.spotSymbolLookupViewController.SelectedSymbol = this.curveSettings.RootItem.ExpDates[0].SpotSymbol;
            }
        }
    }
}
