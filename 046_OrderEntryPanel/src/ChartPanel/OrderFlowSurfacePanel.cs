/*
 * Hosts an order-flow surface renderer inside a chart panel and trims the base chart panel's
 * controls and settings to suit it. GetInfo and Hotkeys describe the plugin to the platform, and
 * Initialize creates the renderer and places it in the chart's main window next to the main price
 * renderer. After that, the renderer is kept current from three places: series replacement events
 * give it the new cache item, settings updates give it the volume abbreviation flag, and the async
 * timer ticks it. Every method that reaches the renderer checks it for null, because the field
 * stays null until Initialize has run.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;


    namespace ChartPanel
    {
        public class OrderFlowSurfacePanel : ChartPanel
    {
        /// <summary>
        /// Stays null until Initialize assigns it, so each use elsewhere is null-guarded.
        /// </summary>
        public OrderFlowSurfaceRenderer orderFlowSurfaceRenderer;
        public override bool UseCloseConfirmation => false;

        protected override string OESendingSource => "Order Flow Embedded OE";

        /// <summary>
        /// Builds the plugin descriptor from the Panel window preset, with drag and drop allowed
        /// and GPU browser usage; the custom properties mark the panel as a symbol provider that
        /// users may create manually.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            var nativeWindowParameters = NativeWindowParameters.Panel;
            nativeWindowParameters.AllowDrop = true;
            nativeWindowParameters.BrowserUsageType = BrowserUsageType.GPU;
            return new PluginInfo()
                   {
                       Name = "OrderFlowSurfacePanel",
                       Title = loc.key("Order flow surface"),
                       FolderName = "ChartPanel",
                       TemplateName = "layout.html",
                       IconName = "ofs.ico",
                       Group = PluginGroup.Analytic,
                       ShortName = "OFS",
                       SortIndex = 100,
                       WindowParameters = nativeWindowParameters,
                       HelpURL = "https://help.mitano.com/analytics-panels/order-flow-surface",
                       CustomProperties = new Dictionary<string, object>
                                          {
                                              {"SYMBOL_PROVIDER", true},
                                              {"ALLOW_MANUAL_CREATION", true}
                                          },
                       AllowSaveSymbolAndAccountToTemplate = true
                   };
        }

        /// <summary>
        /// Twice the unit size in each direction, so a 300x200 unit gives a default size of
        /// 600x400.
        /// </summary>
        public override Size DefaultSize => new Size(UnitSize.Width * 2, UnitSize.Height * 2);

        /// <summary>
        /// Each read builds a new list whose only entry is the screenshot hotkey.
        /// </summary>
        public static List<Hotkey> Hotkeys
        {
            get
            {
                return new List<Hotkey>
                       {
                           MakeScreenshotHotkey.Create()
                       };
            }
        }

        /// <summary>
        /// History is loaded as ticks on the last price rather than as time bars.
        /// </summary>
        protected override HistoryAggregation DefaultHistoryAggregation => new HistoryAggregationTick(HistoryType.Last);

        public override IList<SettingItem> Settings
        {
            get
            {
                // The list from the base class is edited in place and then returned, so every
                // change below applies to the items the base class produced.
                List<SettingItem> buildInSettingItems = base.Settings as List<SettingItem>;
                var showToolbarSetting = buildInSettingItems.GetItemByName("ShowToolbar");
                // The separator group of ShowToolbar is captured so that ShowVolumeMarkers can be
                // moved into it further down; it is null when ShowToolbar is absent, and then no
                // move happens.
                var ofsStandaloneSeparatorGroup = showToolbarSetting?.SeparatorGroup;
                if (buildInSettingItems?.Count > 0)
                {
                    foreach (var setting in buildInSettingItems)
                    {
                        if (setting.Name == "ChartSettings" && setting.Value is List<SettingItem> chartSettings)
                        {
                            // Hides the whole ChartSettings group, yet its children are still
                            // adjusted below.
                            setting.VisibilityMode = VisibilityMode.None;
                            foreach (var chartSetting in chartSettings)
                            {
                                // These chart items remain, but only in ScriptMode visibility.
                                if (chartSetting.Name == "Info window" || chartSetting.Name == "VolumeBarsGroup" || chartSetting.Name == "ShowTimeToNextBar" || chartSetting.Name == "TimeToNextBarFont" || chartSetting.Name == "TimeToNextBarColor")
                                {
                                    chartSetting.VisibilityMode = VisibilityMode.ScriptMode;
                                }
                                if (chartSetting.Name == "PriceScaleGroup" && chartSetting.Value is List<SettingItem> priceScaleSettings)
                                {
                                    foreach (var priceScaleSetting in priceScaleSettings)
                                    {
                                        if (priceScaleSetting.Name == "relativeScaleType" || priceScaleSetting.Name == "relativeCalcType" || priceScaleSetting.Name == "logBase")
                                        {
                                            priceScaleSetting.VisibilityMode = VisibilityMode.ScriptMode;
                                        }
                                    }
                                }
                                if (chartSetting.Name == "Data style" && chartSetting.Value is List<SettingItem> dataStyleSetting)
                                {
                                    foreach (var data in dataStyleSetting)
                                    {
                                        // Hides the chart type selector, and relabels the
                                        // last-tick line colour as "Last color" with its Relation
                                        // cleared.
                                        if (data.Name == "gr_type")
                                        {
                                            data.Visible = false;
                                        }
                                        if (data.Name == "LineTickLastColor")
                                        {
                                            data.Text = loc._("Last color");
                                            data.Relation = null;
                                        }
                                    }
                                }
                                if (ofsStandaloneSeparatorGroup != null && chartSetting.Name == "ShowVolumeMarkers")
                                {
                                    chartSetting.SeparatorGroup = ofsStandaloneSeparatorGroup;
                                }
                            }
                        }
                        // The title is supplied by the SymbolInPluginTitle set in Initialize.
                        if (setting.Name == "CustomTitle")
                        {
                            setting.VisibilityMode = VisibilityMode.None;
                        }
                        else if (setting.Name == "HistoryType")
                        {
                            setting.VisibilityMode = VisibilityMode.ScriptMode;
                        }
                        else if (setting.Name == "ShowConfirmationOnClosePanel")
                        {
                            setting.VisibilityMode = VisibilityMode.ScriptMode;
                        }
                    }
                }
                return buildInSettingItems;
            }
            set
            {
                // The setter only adds to the incoming items when they hold a ChartSettings group
                // whose value is a list containing a BidAskColors pair colour. In that case a copy
                // of that colour, renamed pairlineColor, goes into a new "Data style" group
                // appended to that list before the base setter runs. Each qualifying assignment
                // appends one more such group.
                if (value.GetItemByName("ChartSettings") is SettingItemGroup chartSettingItemGroup
                    && chartSettingItemGroup.Value is List<SettingItem> settingItems)
                {
                    var bidAskColorSettingItem = settingItems.GetItemByName("BidAskColors") as SettingItemPairColor;
                    if (bidAskColorSettingItem != null)
                    {
                        var pairLinesSettingItem = bidAskColorSettingItem.GetCopy();
                        pairLinesSettingItem.Name = "pairlineColor";
                        settingItems.Add(new SettingItemGroup("Data style", new List<SettingItem> { pairLinesSettingItem }, 0));
                    }
                }
                base.Settings = value;
            }
        }

        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            // Base grouping runs first, so the visual group read from ShowSideBar is the one the
            // base assigned.
            base.ProcessSettingsVisualGroups(settings);
            var showSideBarSettingItem = settings.GetItemByName("ShowSideBar");
            var showSideBarVisualGroup = showSideBarSettingItem.VisualGroup as SettingItemVisualGroup;
            // Passes that group and the orderFlowRendererSettings key to ApplyVisualGroup, tying
            // the order-flow renderer items to the sidebar setting's group.
            settings.ApplyVisualGroup(showSideBarVisualGroup, "orderFlowRendererSettings");
        }

        public override void UpdateSettings()
        {
            // Re-reads the application-wide AbbreviateVolumes flag and redraws the chart buffer so
            // the renderer's volume labels show the change; nothing happens before Initialize.
            base.UpdateSettings();
            if (orderFlowSurfaceRenderer != null)
            {
                orderFlowSurfaceRenderer.AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");
                chart.RedrawBuffer();
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            // The renderer starts with the current AbbreviateVolumes value, and ThemeChanged(true)
            // runs once right after it is created.
            orderFlowSurfaceRenderer = new OrderFlowSurfaceRenderer(chart)
                                       {
                                           AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes")
                                       };
            orderFlowSurfaceRenderer.ThemeChanged(true);
            // Inserting at the main price renderer's index puts this renderer directly ahead of it
            // in the list and moves the price renderer one place later.
            chart.MainWindow.Renderers.Insert(chart.MainWindow.Renderers.IndexOf(chart.mainPriceRenderer), orderFlowSurfaceRenderer);

            // Keeps the renderer's CashItem matched to whatever series the chart swaps in.
            chart.OnReplaceCacheItemSeries += Chart_OnReplaceCacheItemSeries;
            // Interval, range and style controllers, the overlay button and info window variants
            // are all turned off, while day separators on the time scale are turned on.
            tfController.Visible = false;
            rangeController.Visible = false;
            styleController.Visible = false;
            sidebarManager.addOverlayButton.Visible = false;
            chart.InfoWindowRenderer.DisplayVariants = DisplayVariants.None;
            chart.timeScaleRendererSettings.DaySeparatorSettings.Visibility = true;
            CustomPluginTitle = new SymbolInPluginTitle(this);

            // Passes 20 to the main window's X-scale check.
            chart.MainWindow.CheckAndSetXScale(20);
            // The embedded order entry starts hidden.
            ShowOe = false;
        }

        protected override void InitializeSymbolLookup()
        {
            // Replaces the base symbol lookup with a toolbar symbol item owned by this panel,
            // wired to the panel's value-changed and drag-and-drop handlers.
            symbolController = new ToolBarRendererSymbolItem {Owner = this};
            symbolController.ValueChanged += SymbolController_ValueChanged;
            symbolController.OnDoDragDrop += SymbolController_OnDoDragDrop;
        }

        private void Chart_OnReplaceCacheItemSeries(ChartCashItemSeries obj)
        {
            if (orderFlowSurfaceRenderer != null)
            {
                orderFlowSurfaceRenderer.CashItem = obj.CashItem;
            }
        }

        protected override void SelectHistoryRange()
        {
            // Returns without refreshing when the range controller or its selection is missing.
            // The controller is hidden in Initialize but is still consulted here.
            if (rangeController == null || rangeController.SelectedItem == null) return;

            // add empty parameter to trigger history refreshing
            chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.SymbolAccountInterval), new DateTime[2]);
        }

        public override void OnAsyncTimer()
        {
            // Base timer work runs first; the renderer then ticks, if it exists.
            base.OnAsyncTimer();
            orderFlowSurfaceRenderer?.TickAsync();
        }

            #region Symbol stretching

            bool showToolbar = true;
        #endregion
    }
}
