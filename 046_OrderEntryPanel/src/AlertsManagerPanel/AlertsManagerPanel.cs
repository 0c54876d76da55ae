/*
 * Shows alert monitors in a table panel and keeps one close-confirmation flag in a static field,
 * so the general settings, each panel's own settings and UseCloseConfirmation all read and write
 * the same value. Initialize sets up a two-row grid and creates the view model and a view bound to
 * it. Populate fills the view model before the base table populates. Layout, context menu,
 * localization and disposal are passed on to the view, so Initialize has to run before Populate,
 * ShowContextMenu, Localize or Dispose, which use the view or view model directly.
 */
using System.Collections.Generic;
using System.Drawing;
using AlertsManagerPanel.Misc;
using AlertsManagerPanel.ViewModel;
using AlertsManagerPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.EqualityComparers;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Services;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace AlertsManagerPanel
{
    public class AlertsManagerPanel : TablePlugin
    {
        /// <summary>
        /// Shared comparer for lists of alert monitors, which uses UniqueIdEqualityComparer for the
        /// items.
        /// </summary>
        internal static readonly ListEqualityComparer<IAlertMonitor> ItemsEqualityComparer = 
            new ListEqualityComparer<IAlertMonitor>(new UniqueIdEqualityComparer());

        private AlertsManagerViewModel viewModel;
        private AlertsManagerView view;

        /// <summary>
        /// Static, so every panel instance sees and changes the same value.
        /// </summary>
        private static bool showConfirmationOnPanelClose;

        public static PluginInfo GetInfo() => new PluginInfo
        {
            Name = "AlertsManagerPanel",
            Group = PluginGroup.General,
            Title = loc.key("Alerts manager"),
            ShortName = "AlM",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
            {
                BrowserUsageType = BrowserUsageType.CurrentProfile,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.RelativeToPluginGroup
            },
            CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } }
        };

        /// <summary>
        /// Three units wide and one unit high; a 100x50 unit gives 300x50.
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width * 3, this.UnitSize.Height);

        public static IList<SettingItem> GeneralSettings
        {
            // A new list is built on each get, holding the values current at that moment. The
            // confirmation item is hidden from the user but stays in the list so the setter can
            // read it back.
            get => new List<SettingItem>
            {
                new SettingItemBoolean("autoOpenAlertsLog", Application.Instance.Alerts.AutoOpenAlertsLog, 0)
                    { Text = loc._("Auto open Alerts Log panel") },
                new SettingItemBoolean("ShowConfirmationOnClosePanel", showConfirmationOnPanelClose, 0)
                    { VisibilityMode = VisibilityMode.Hide }
            };
            set
            {
                // The current value is the fallback, so a missing key leaves the setting as it
                // was.
                Application.Instance.Alerts.AutoOpenAlertsLog = value.GetValueOrDefault(Application.Instance.Alerts.AutoOpenAlertsLog, "autoOpenAlertsLog");
                showConfirmationOnPanelClose = value.GetValueOrDefault(showConfirmationOnPanelClose, "ShowConfirmationOnClosePanel");
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var result = base.Settings;
                // Uses the same key as the hidden general setting, and both end up in the same
                // static field.
                result.Add(new SettingItemBoolean("ShowConfirmationOnClosePanel", this.UseCloseConfirmation, 50)
                           { Text = loc._("Confirm on panel's close") });
                return result;
            }
            set
            {
                base.Settings = value;
                // Because UseCloseConfirmation writes the static field, restoring one panel's
                // settings changes the value for all panels.
                this.UseCloseConfirmation = value.GetValueOrDefault(this.UseCloseConfirmation, "ShowConfirmationOnClosePanel");
            }
        }

        protected override TableItem AssociatedTableItem => new AlertsManagerTableItem();
        
        public override bool UseCloseConfirmation
        {
            get => showConfirmationOnPanelClose;
            set => showConfirmationOnPanelClose = value;
        }

        public override void Initialize()
        {
            base.Initialize();

            var window = this.Window;
            window.ReinitializeGridStructure(new NativeGridDefinition
            {
                Rows = new List<NativeGridItemDefinitionDefinition>
                {
                    new NativeGridItemDefinitionDefinition(true, 100),
                    new NativeGridItemDefinitionDefinition(false, 100)
                },
                Columns = new List<NativeGridItemDefinitionDefinition>
                {
                    new NativeGridItemDefinitionDefinition(false, 100)
                }
            });

            this.viewModel = new AlertsManagerViewModel();
            
            this.view = new AlertsManagerView(this.Window, this.Table)
            {
                BindingContext = this.viewModel
            };

            // The open-plugin service gets its screen names from the view model's GetScreenName.
            RegisterService<OpenPluginService>(s =>
                                               {
                                                   s.PluginNameProvider = AlertsManagerViewModel.GetScreenName;
                                               });
        }

        public override void Populate(PluginParameters args = null)
        {
            this.viewModel.Populate();
            
            base.Populate(args);
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            // The null check lets this run before Initialize has created the view.
            this.view?.OnLayoutUpdated(this.NonClientMargin);
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // The view adds its entries before the base shows the menu.
            this.view.PrepareContextMenu(contextMenu);
            base.ShowContextMenu(contextMenu);
        }

        public override void Localize()
        {
            base.Localize();
            this.view.Localize();
        }

        public override void Dispose()
        {
            // The view is disposed before the base plugin.
            this.view.Dispose();
            base.Dispose();
        }
    }
}
