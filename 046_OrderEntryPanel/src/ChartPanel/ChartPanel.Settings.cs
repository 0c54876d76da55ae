/*
 * Lets the chart panel save and restore its user settings, covering its own toggles, the embedded
 * chart, and the order-entry, time-and-sales and power-trades panels tied to it. The getter builds
 * one flat list of named items, some shown to the user and some marked OnlyForRestore. The setter
 * looks the same names up through a SettingsHolder and applies only those it finds. Item names are
 * the only link between the two, so a key renamed on one side is silently dropped on the other.
 * The layout and duplicate variants strip the linked-panel ids (and, for duplicates, the chart's
 * Id) from those lists.
 */
namespace ChartPanel
{
    #region Using

    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.LadderView;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    #endregion

    public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin,
        IAggregationSupportedPlugin, IDrawingToolSupportedPlugin, ISymbolsMappingDependency,
        ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
    {
        #region Properties

        /// <summary>
        /// <para xml:lang="en">Settings that users can change</para>
        /// <para xml:lang="ru">Настройки, которые может изменять пользователь</para>
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Everything below is appended to the base list, so base items keep their place at
                // the front.
                IList<SettingItem> items = base.Settings;

                items.Add(new SettingItemGroup("FormattedValueProviderSI",
                    FormattedValueProvider.Settings));

                // The chart can be null, and then every chart-dependent item is left out of the
                // list.
                if (chart != null)
                {
                    items.Add(new SettingItemGroup("ChartSettings", chart.Settings)
                    { Text = loc._("Chart settings") });
                }
                
                // A separator group with sort value 50; the items below that set SeparatorGroup to
                // it are grouped under "Additional".
                var additional = new SettingItemSeparatorGroup(loc._("Additional"), 50);
            
                if (chart != null)
                {
                    // One color item carries two values: the font color, and visibility through
                    // its checkbox. The setter reads both from this item after casting it to
                    // SettingItemColor.
                    items.Add(new SettingItemColor("SymbolDescOnChart",
                        chart.SymbolDescOnChartRenderer.FontColor, 15)
                    {
                        ColorText = loc._("Text"),
                        WithCheckBox = true,
                        Text = loc._("Show symbol description"),
                        Checked = chart.SymbolDescOnChartRenderer.Visible,
                        SeparatorGroup = additional
                    });
                }

                items.Add(new SettingItemBoolean(nameof(ShowSideBar), ShowSideBar, 20)
                { SeparatorGroup = additional, Text = loc._("Show objects toolbar") });

                // The key is the literal "ShowToolbar", not nameof(ShowToolBar), and the setter
                // looks up the same literal.
                items.Add(new SettingItemBoolean("ShowToolbar", ShowToolBar, 30)
                { SeparatorGroup = additional, Text = loc._("Show toolbar") });

                items.Add(new SettingItemBoolean(nameof(ShowVABar), ShowVABar, 35)
                { SeparatorGroup = additional, Text = loc._("Show volume analysis toolbar") });

                if (chart?.EndofBarRenderer != null)
                {
                    items.Add(new SettingItemBoolean("ShowQuickOE", chart.QuickOERenderer.Visible, 35)
                    { SeparatorGroup = additional, Text = loc._("Show Quick OE") });
                }

                // Saved under the ShowConfirmationOnClosePanel name but filled from
                // UseCloseConfirmation; the setter writes it back only on a manual change.
                items.Add(new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), this.UseCloseConfirmation, 50)
                { SeparatorGroup = additional, Text = loc._("Confirm on panel's close") });

                
                var visibilityGroup = new SettingItemSeparatorGroup(loc._("Visibility"), 0);
                
                new SettingItemRelationEnability("chart.showingOE", true);
                // "ShowOebar" is the name the relation built for the order-entry settings refers
                // to, so those items are enabled only while this box is checked.
                items.Add(new SettingItemBoolean("ShowOebar", ShowOe, 10)
                { Text = loc._("Show Order entry") });

                // The live panel's ID wins. When no panel exists yet, the ID kept from an earlier
                // restore is written again, so it is not lost by saving before the panel is
                // created; otherwise the value is null.
                string timeSalesRestoreId = null;
                if (TimeSalesPanel != null)
                {
                    timeSalesRestoreId = TimeSalesPanel.ID;
                }
                else if (!string.IsNullOrEmpty(TimeSalesRestoreId))
                {
                    timeSalesRestoreId = TimeSalesRestoreId;
                }

                // Restore-only items carry state that the setter puts back into the restore fields
                // and flags.
                items.Add(new SettingItemString(nameof(TimeSalesRestoreId), timeSalesRestoreId)
                    { VisibilityMode = VisibilityMode.OnlyForRestore });
                items.Add(new SettingItemBoolean(nameof(TimeSalesVisible), TimeSalesVisible)
                    { VisibilityMode = VisibilityMode.OnlyForRestore });

                // Same fallback order as for time and sales: live panel ID, then stored restore
                // ID, then null.
                string restoreId = null;
                if (PowerTradesPanel != null)
                {
                    restoreId = PowerTradesPanel.ID;
                }
                else if (!string.IsNullOrEmpty(PowerTradesRestoreId))
                {
                    restoreId = PowerTradesRestoreId;
                }

                items.Add(new SettingItemString("PowerTradesRestoreId", restoreId)
                { VisibilityMode = VisibilityMode.OnlyForRestore });
                items.Add(new SettingItemBoolean("PowerTradesVisible", PowerTradesPanelVisible)
                { VisibilityMode = VisibilityMode.OnlyForRestore });
                items.Add(new SettingItemBoolean(nameof(EnabledKeyBoardTrading), EnabledKeyBoardTrading)
                { VisibilityMode = VisibilityMode.OnlyForRestore });

                // Same fallback for the order-entry plugin, using RestoreOeId.
                string oeID = null;
                if (oePlugin != null)
                {
                    oeID = oePlugin.ID;
                }
                else if (!string.IsNullOrEmpty(RestoreOeId))
                {
                    oeID = RestoreOeId;
                }
                items.Add(new SettingItemString("oeID", oeID)
                { VisibilityMode = VisibilityMode.OnlyForRestore });
                items.Add(new SettingItemDouble("OEQuantity", OeQuantity)
                { VisibilityMode = VisibilityMode.OnlyForRestore, SortIndex = 70 });

                // The power-trades panel's own settings are nested as one group; an exception
                // while reading them is swallowed so the rest of the list is still built.
                if (PowerTradesPanel != null && PowerTradesPanel is Plugin powerTrades)
                {
                    try
                    {
                        items.Add(new SettingItemGroup(
                            "PowerTradesSI",
                            powerTrades.Settings)
                        { VisibilityMode = VisibilityMode.OnlyForRestore });
                    }
                    catch (Exception)
                    { }
                }

                if (oePlugin != null)
                {
                    var settings = oePlugin.Settings;
                    // A single relation instance is shared by every order-entry item it is
                    // attached to.
                    var enabelingRelation = new SettingItemRelationEnability("ShowOebar", true);
                    // The cast picks the ExpandGroups extension, which flattens nested groups so
                    // items inside sub-groups also get the relation.
                    var expandedSettings = ((IEnumerable<SettingItem>)settings).ExpandGroups();
                    if (expandedSettings != null)
                    {
                        foreach (SettingItem it in expandedSettings)
                        {
                            // Only always-visible items without a relation of their own are
                            // linked, so relations set by the order-entry plugin stay intact.
                            if (it.VisibilityMode == VisibilityMode.Always && it.Relation is null)
                            {
                                it.Relation = enabelingRelation;
                            }
                        }
                    }

                    // Saved under nameof(oeSettings), i.e. "oeSettings", the key the setter looks
                    // for.
                    items.Add(new SettingItemGroup(nameof(oeSettings), settings));
                }

                // Splitter positions are stored as fractions of the width of column 4. Example:
                // column 0 at 300 and column 4 at 1200 give vKoef = 0.25. The fullWidth > 0 check
                // skips both ratios rather than divide by zero, and any exception is only logged.
                try
                {
                    double fullWidth = this.Window.GetColumnWidthByIndex(4);
                    if (fullWidth > 0)
                    {
                        double value = 7;
                        value = (double)((decimal)this.Window.GetColumnWidthByIndex(0) / (decimal)fullWidth);
                        items.Add(new SettingItemDouble("vKoef", value)
                        { VisibilityMode = VisibilityMode.OnlyForRestore });

                        double value2 = 2;
                        value2 = (double)((decimal)this.Window.GetColumnWidthByIndex(2) / (decimal)fullWidth);
                        items.Add(new SettingItemDouble("vKoef2", value2)
                        { VisibilityMode = VisibilityMode.OnlyForRestore });
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }

                // Event trading quantity and visibility below are enabled only while this flag is
                // set, through relations on its name.
                items.Add(new SettingItemBoolean(nameof(EnableEventTrading), EnableEventTrading, 10)
                { Text = loc._("Enable Event trading (depends on connection)") });
        
                if (chart != null)
                {
                    // The key is built from nameof as "EventTradingRenderer.OrderQuantity"; the
                    // setter builds it with the same expression. The quantity cannot go below 1
                    // lot.
                    items.Add(new SettingItemDouble(
                        $"{nameof(chart.EventTradingRenderer)}.{nameof(chart.EventTradingRenderer.OrderQuantity)}",
                        chart.EventTradingRenderer.OrderQuantity, 20)
                    {
                        Text = loc._("Quantity (lots)"),
                        Minimum = 1,
                        Relation = new SettingItemRelationEnability(nameof(EnableEventTrading), true)
                    });
                    items.Add(new SettingItemBoolean(
                        "ShowEventTrading",
                        chart.EventTradingRenderer.Visible, 30)
                    {
                        Text = loc._("Show Event trading"),
                        Relation = new SettingItemRelationEnability(nameof(EnableEventTrading), true)
                    });
                }
                return items;
            }
            // Base settings are applied first. Each block below runs only when its key is present,
            // so a partial list leaves the other state as it was. The casts expect the value types
            // the getter wrote.
            set
            {
                base.Settings = value;
                var settingsHolder = new SettingsHolder(value);

                SettingItem item = null;

                try
                {
                    // A failure while applying chart settings is logged, and the remaining
                    // settings are still applied.
                    if (settingsHolder.TryGetValue("ChartSettings", out item))
                    {
                        chart.Settings = (IList<SettingItem>)item.Value;
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }

                // The type check skips the item unless its value is a setting list.
                if (settingsHolder.TryGetValue("FormattedValueProviderSI", out item)
                    && item.Value is IList<SettingItem> formattedValueProviderSettings)
                {
                    FormattedValueProvider.Settings = formattedValueProviderSettings;
                }

                if (settingsHolder.TryGetValue(nameof(ShowSideBar), out item))
                {
                    this.ShowSideBar = (bool)item.Value;
                }

                if (settingsHolder.TryGetValue(nameof(EnabledKeyBoardTrading), out item))
                {
                    this.EnabledKeyBoardTrading = (bool)item.Value;
                }

                // The toolbar button's check state follows ShowOe, and the toolbar background is
                // marked dirty so the button is redrawn.
                if (settingsHolder.TryGetValue("ShowOebar", out item))
                {
                    this.ShowOe = (bool)item.Value;

                    this.showQuickTradingToolbarButton.Checked = this.ShowOe;
                    this.topToolBarRenderer.BGisDirty();
                }

                if (settingsHolder.TryGetValue(nameof(EnableEventTrading), out item))
                {
                    this.EnableEventTrading = (bool)item.Value;
                }

                if (settingsHolder.TryGetValue($"{nameof(chart.EventTradingRenderer)}.{nameof(chart.EventTradingRenderer.OrderQuantity)}", out item))
                {
                    chart.EventTradingRenderer.OrderQuantity = (double)item.Value;
                }
                if (settingsHolder.TryGetValue("ShowEventTrading", out item))
                {
                    chart.EventTradingRenderer.Visible = (bool)item.Value;
                    // Keeps the event trading toolbar button in step with the new visibility.
                    UpdateEvenTradingButton();
                }


                if (settingsHolder.TryGetValue("ShowToolbar", out item))
                {
                    this.ShowToolBar = (bool)item.Value;
                }

                if (settingsHolder.TryGetValue(nameof(ShowVABar), out item))
                {
                    this.ShowVABar = (bool)item.Value;
                }

                if (settingsHolder.TryGetValue("ShowQuickOE", out item))
                {
                    chart.QuickOERenderer.Visible = (bool)item.Value;
                }

                if (settingsHolder.TryGetValue("ShowEndOfBar", out item))
                {
                    chart.EndofBarRenderer.Visible = (bool)item.Value;
                }

                // Color and visibility both come from the one color item written by the getter.
                if (settingsHolder.TryGetValue("SymbolDescOnChart", out item)
                    && item is SettingItemColor icolor)
                {
                    chart.SymbolDescOnChartRenderer.FontColor = icolor.GetValue<Color>();
                    chart.SymbolDescOnChartRenderer.Visible = icolor.Checked;
                }

                // A plain boolean under "ShowSymbolDescOnChart" is applied after the color item,
                // so it decides visibility when both are present.
                if (settingsHolder.TryGetValue("ShowSymbolDescOnChart", out item))
                {
                    chart.SymbolDescOnChartRenderer.Visible = (bool)item.Value;
                }


                // Restore IDs are only stored here; they are used when the linked panels are
                // created later.
                if (settingsHolder.TryGetValue(nameof(TimeSalesRestoreId), out item))
                {
                    this.TimeSalesRestoreId = (string)item.Value;
                }
                if (settingsHolder.TryGetValue(nameof(PowerTradesRestoreId), out item))
                {
                    this.PowerTradesRestoreId = (string)item.Value;
                }
                if (settingsHolder.TryGetValue("oeID", out item))
                {
                    this.RestoreOeId = (string)item.Value;
                }
                if (settingsHolder.TryGetValue(nameof(TimeSalesVisible), out item))
                {
                    this.TimeSalesVisible = (bool)item.Value;
                }
                // Applied only when the value was changed manually; any other reason leaves
                // UseCloseConfirmation unchanged.
                if (settingsHolder.TryGetValue(nameof(ShowConfirmationOnClosePanel), out item)
                    && item.ValueChangingReason == SettingItemValueChangingReason.Manually)
                {
                    this.UseCloseConfirmation = (bool)item.Value;
                }
                // The settings go straight to an existing power-trades panel and are always cached
                // in powerTradesSettings as well.
                if (settingsHolder.TryGetValue("PowerTradesSI", out item) &&
                    item.Value is IList<SettingItem> powerTradesSI)
                {
                    if (this.PowerTradesPanel != null)
                    {
                        this.PowerTradesPanel.Settings = powerTradesSI;
                    }

                    this.powerTradesSettings = powerTradesSI;
                }
                if (settingsHolder.TryGetValue("OEQuantity", out item))
                {
                    this.OeQuantity = (double)item.Value;
                }

                // An existing order-entry plugin gets the list at once, and if the list has a
                // "slimMode" or "Alignment" item the layout is refreshed through Window.Invoke.
                // With no plugin, the list is cached in oeSettings instead.
                if (settingsHolder.TryGetValue(nameof(oeSettings), out item) && item.Value is IList<SettingItem> list)
                {
                    if (this.oePlugin != null)
                    {
                        this.oePlugin.Settings = list;
                        if (SettingItemExtensions.GetItemByName(list, "slimMode") != null || SettingItemExtensions.GetItemByName(list, "Alignment") != null)
                        {
                            this.Window.Invoke(OnLayoutUpdated);
                        }
                    }
                    else
                    {
                        this.oeSettings = list;
                    }
                }

                // Both ratios must be present as SettingItemDouble before the grid is rebuilt.
                // They are kept in the restoredVkoef fields, and any exception here is ignored.
                try
                {
                    if (value.GetItemByName("vKoef") is SettingItemDouble koef)
                    {
                        if (value.GetItemByName("vKoef2") is SettingItemDouble koef2)
                        {
                            this.restoredVkoefSplitter1 = (double)koef.Value;
                            this.restoredVkoefSplitter2 = (double)koef2.Value;
                            ReinitializeGridStructure(this.restoredVkoefSplitter1.Value, this.restoredVkoefSplitter2.Value, 0);
                        }

                    }
                }
                catch
                {
                }

                // Runs last, so the buttons reflect every flag set above.
                UpdateButtons();
            }
        }

        /// <summary>
        /// The layout copy is the base layout list without the linked-panel restore IDs and
        /// "DaysCount".
        /// </summary>
        public override IList<SettingItem> SettingsToLayout
        {
            get
            {
                SettingsHolder set = new(base.SettingsToLayout);

                set.Remove(nameof(TimeSalesRestoreId));
                set.Remove("PowerTradesRestoreId");
                set.Remove("oeID");
                set.Remove("DaysCount");

                return set.Values.ToList();
            }
        }

        /// <summary>
        /// A duplicate drops the linked-panel IDs and the chart's "Id" item, so the copy carries
        /// none of them.
        /// </summary>
        protected override IList<SettingItem> FilterSettingsForDublicate(IList<SettingItem> settings)
        {
            settings = base.FilterSettingsForDublicate(settings);

            var sh = new SettingsHolder(settings);
            sh.Remove(nameof(TimeSalesRestoreId));
            sh.Remove("PowerTradesRestoreId");
            sh.Remove("oeID");
            if (sh.TryGetValue("ChartSettings", out var item) && item is SettingItemGroup chartSettingsGroup)
            {
                // The cast requires the group's value to be a List<SettingItem>; the Id item is
                // removed from that list in place.
                var chartItems = (List<SettingItem>)chartSettingsGroup.Value;
                var toRemove = chartItems.FirstOrDefault(it => it.Name == "Id");

                if (toRemove != null)
                {
                    chartItems.Remove(toRemove);
                }
            }

            return sh.Values.ToList();
        }

        public override object GetDuplicateParameters()
        {
            // Null when there is no order-entry plugin or it is not a Plugin.
            return (oePlugin as Plugin)?.GetDuplicateParameters();
        }
        #endregion
    }
}
