/*
 * Draws a VWAP line with its deviation bands over the chart's main price series, adds price
 * markers for the latest VWAP item, and reports the plotted price range for scaling. LoadData
 * builds a VWAP history request for the current symbol and hands it to the loader. It runs when
 * the required settings change, or when the chart model's custom session changes while the
 * renderer is visible. The loader's success and item-update callbacks recompute forward
 * extensions, extend the data and check alerts. The finished forward extensions are handed to the
 * line drawer. FindMinMax reports the range recorded by the most recent Draw.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Abstractions;
    using TradingPlatform.BusinessLayer.History.Aggregations;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
    using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;
    using TradingPlatform.PresentationLayer.Plugins.VWAPRenderer.Renderer;

    /// <summary>
    /// Represents a renderer for displaying VWAP (Volume-Weighted Average Price) on a chart.
    /// </summary>
    public partial class ChartVwapRenderer : VolumeAnalysisBaseRenderer, ICurrentSymbol
    {
        /// <summary>
        /// Specifies the name of the VWAP renderer.
        /// </summary>
        public const string RENDERER_NAME = "VWAP";

        /// <summary>
        /// The current symbol associated with the VWAP renderer.
        /// </summary>
        private Symbol currentSymbol;

        /// <summary>
        /// Represents the command used to set the visibility of volume analysis charts.
        /// </summary>
        private readonly SetVwapVisibilityChartCommand chartCommand;

        /// <summary>
        /// Represents the drawer responsible for handling the rendering logic of VWAP (Volume Weighted Average Price) on a chart.
        /// </summary>
        private readonly VwapDataRenderer vwapLineDrawer;

        /// <summary>
        /// Represents the loader responsible for loading VWAP (Volume Weighted Average Price) data.
        /// </summary>
        private readonly 난.VwapDataCache vwapLoader;

        /// <summary>
        /// Provides settings for rendering VWAP.
        /// </summary>
        private readonly VwapRendererSettings settings;

        /// <summary>
        /// Represents an extender for VWAP (Volume Weighted Average Price) chart renderer.
        /// </summary>
        private readonly VwapDataExtender vwapExtender;

        /// <summary>
        /// Builds the forward extension of the VWAP lines.
        /// </summary>
        private readonly 너.VwapForwardExtensions vwapForwardExtensionDrawer;

        /// <summary>
        /// Plays the alerts of the VWAP line and bands when the last bar touches them (nothing made them, so the
        /// alerts the settings offer never played).
        /// </summary>
        private readonly 너.VwapAlerts vwapAlerts;

        /// <summary>
        /// Lowest and highest values plotted by the last Draw. They are reset to the opposite
        /// extremes at the start of every Draw and read by FindMinMax.
        /// </summary>
        private double minRendererValue;
        private double maxRendererValue;
        /// <summary>
        /// When set, LoadData uses this aggregation with the FixedDate data type instead of the
        /// chart's own aggregation, and the Settings getter hides the base period selector.
        /// </summary>
        private HistoryAggregation customHistoryAggregation;

        /// <summary>
        /// Indicates whether the VWAP renderer is currently loading data.
        /// </summary>
        public bool IsLoading => vwapLoader.IsLoading;

        /// <summary>
        /// Gets a value indicating whether the settings can be stored manually.
        /// </summary>
        public override bool StoreSettingsManually => true;

        /// <summary>
        /// Gets or sets the current symbol for ChartVwapRenderer.
        /// </summary>
        public Symbol CurrentSymbol
        {
            get
            {
                return this.currentSymbol;
            }

            set
            {
                this.currentSymbol = value;
            }
        }

        /// <summary>
        /// Gets the command associated with the chart VWAP visibility.
        /// </summary>
        /// <value>
        /// The command used to set the visibility of the chart VWAP.
        /// </value>
        public SetVwapVisibilityChartCommand ChartCommand => this.chartCommand;

        /// <summary>
        /// Returns the localized name of the renderer.
        /// </summary>
        public string LocalizedRendererName => loc._(RENDERER_NAME, null, RENDERERS_LOCALIZATION_CATEGORY) + " #" + this.ChartCommand.Index.ToString();

        /// <summary>
        /// Gets the name of the settings group for the VWAP renderer.
        /// </summary>
        private string settingsGroupName => RENDERER_NAME + this.ChartCommand.Index.ToString();

        /// <summary>
        /// Gets the current session container. A session container manages trading sessions and their associated data.
        /// </summary>
        internal ISessionsContainer CurrentSessionContainer => this.settings?.CustomSessionTemplate ?? this.chart?.CurrentSessionContainer;

        /// <summary>
        /// Gets or sets the custom history aggregation.
        /// </summary>
        public HistoryAggregation CustomHistoryAggregation
        {
            get
            {
                return this.customHistoryAggregation;
            }

            set
            {
                this.customHistoryAggregation = value;
            }
        }

        /// <summary>
        /// Gets the base period for the VWAP calculation based on the localized selection.
        /// </summary>
        public SettingItemSelectorLocalized BasePeriodSI => this.settings.BasePeriodSI;

        /// <summary>
        /// Gets the setting item for specifying the period value as an integer.
        /// </summary>
        public SettingItemInteger PeriodValueSI => this.settings.PeriodValueSI;

        /// <summary>
        /// Initializes a new instance of the ChartVwapRenderer class for rendering VWAP (Volume Weighted Average Price) on a chart.
        /// </summary>
        public ChartVwapRenderer(BasePeriod basePeriod, int multiplier, Chart chart, SetVwapVisibilityChartCommand chartCommand)
            : base(chart)
        {
            // Listens for chart model changes so that a change of custom session reloads the data.
            // Dispose unsubscribes the same handler.
            if (this.chart?.Model != null)
            {
                this.chart.Model.ModelItemChanged += this.OnModelItemChanged;
            }

            this.chartCommand = chartCommand;
            this.UseInAutoScale = true;
            // The period and multiplier passed to the constructor become the initial base period
            // and period value. Alerts are allowed from the start.
            this.settings = new VwapRendererSettings()
            {
                BasePeriod = basePeriod,
                PeriodValue = multiplier,
                AllowAllerts = true,
            };
            // Required setting changes trigger a full reload, while forward-extension setting
            // changes only recompute the extensions from the data already loaded.
            this.settings.OnRequiredSettingsChanged += this.Settings_OnRequiredSettingsChanged;
            this.settings.OnForwardExtensionSettingsChanged += this.Settings_OnForwardExtensionSettingsChanged;

            // Two handlers run after a successful load (forward extension, then data extension)
            // and one runs per updated item. Dispose removes these same three handlers before
            // disposing the loader.
            this.vwapLoader = new 난.VwapDataCache();
            this.vwapLoader.AddOnLoadSuccessCallback(this.OnLoaderSuccessfulLoadDataCallback);
            this.vwapLoader.AddOnItemUpdatedCallback(this.vwapForwardExtensionDrawer_AddOnLoadSuccessCallback);
            this.vwapLoader.AddOnLoadSuccessCallback(this.vwapExtender_AddOnLoadSuccessCallback);

            // Recalculated fires after the forward extensions are rebuilt, and the handler passes
            // them on to the line drawer.
            this.vwapForwardExtensionDrawer = new 너.VwapForwardExtensions(vwapLoader, this.settings);
            this.vwapForwardExtensionDrawer.Recalculated += this.VwapForwardExtensionDrawer_ExtendIsComplete;

            this.vwapExtender = new VwapDataExtender(this.vwapLoader, this.settings);
            this.vwapLineDrawer = new VwapDataRenderer(this.settings);
            this.vwapAlerts = new 너.VwapAlerts(this.vwapLoader, this.settings);

            // The renderer starts hidden, and LoadData returns early while it is hidden, so no
            // data is requested until visibility is turned on.
            this.Visible = false;
        }

        /// <summary>
        /// Draws the VWAP indicator and calculates the minimum and maximum values of the VWAP series.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // Sentinel start values. When anything is drawn, Math.Min and Math.Max below replace
            // them with the drawer's range. Otherwise they stay at the extremes for FindMinMax to
            // see.
            maxRendererValue = double.MinValue;
            minRendererValue = double.MaxValue;

            base.Draw(gr, window, windowsContainer, advParams);

            if (!this.Visible)
            {
                return;
            }

            // With no advanced parameters the pass is treated as foreground.
            ChartToolRendererDrawingType drawingType = ChartToolRendererDrawingType.Foreground;
            if (advParams != null)
            {
                var cadvParams = (ChartRendererDrawingAdvancedParams)advParams;
                if (cadvParams.Tag.ContainsKey(ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType))
                {
                    drawingType = (ChartToolRendererDrawingType)cadvParams.Tag[ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType];
                }
            }

            // The renderer draws in only one of the two passes. For example, with MoveToBackground
            // on, the foreground pass returns here and the background pass draws. With it off, the
            // reverse happens.
            if (drawingType == ChartToolRendererDrawingType.Foreground && this.settings.MoveToBackground ||
                drawingType == ChartToolRendererDrawingType.Background && !this.settings.MoveToBackground)
            {
                return;
            }

            var cashItemSeriesCacheScreenData = this.chart.MainCashItemSeries.ChartScreenData;
            if (cashItemSeriesCacheScreenData == null || cashItemSeriesCacheScreenData.Count == 0)
            {
                return;
            }

            // The time span comes from the first and last visible screen items. When a screen item
            // has no history item, it falls back to the first or last bar of the main series
            // history.
            var minTime = cashItemSeriesCacheScreenData.First().HistoryItem?.TimeLeft ??
                this.chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.Begin].TimeLeft;
            var maxTime = cashItemSeriesCacheScreenData.Last().HistoryItem?.TimeLeft ??
                this.chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End].TimeLeft;

            // Only fully loaded, non-empty VWAP data is drawn. The drawer receives the active
            // price converter and bar width so the line matches the price series scale.
            if (this.vwapLoader.IsLoadedSuccessfully && this.vwapLoader.HistoricalData.Count > 0)
            {
                this.vwapLineDrawer.Draw(
                        gr,
                        window,
                        minTime,
                        maxTime,
                        this.vwapLoader,
                        this.chart.mainPriceRenderer.cashSettings.ActiveConverter,
                        this.chart.BarsWidth,
                        sessionsContainer: this.CurrentSessionContainer);

                // Folds the drawer's range into the renderer range that FindMinMax later reads.
                this.minRendererValue = Math.Min(this.minRendererValue, this.vwapLineDrawer.MinRendererValue);
                this.maxRendererValue = Math.Max(this.maxRendererValue, this.vwapLineDrawer.MaxRendererValue);

                if (this.settings.ShowPriceMarker || this.settings.ShowDeviationsPriceMarkers)
                {
                    // Markers use the latest VWAP item. None are drawn if there is no item, or if
                    // it starts before the leftmost visible time.
                    if (this.vwapLoader.LastVwapItem == null)
                    {
                        return;
                    }

                    if (this.vwapLoader.LastVwapItem.TicksLeft < minTime.Ticks)
                    {
                        return;
                    }

                    // Pointers are collected into the advanced parameters' list, so without those
                    // parameters no markers are produced.
                    ChartRendererDrawingAdvancedParams cParams = advParams as ChartRendererDrawingAdvancedParams;
                    if (cParams == null)
                    {
                        return;
                    }

                    StringFormat stringFormat = Utils.GetStringFormatFromDataGridViewContentAlignment(this.chart.priceScaleRendererSettings.ScaleTextAlignment);

                    if (this.settings.ShowPriceMarker)
                    {
                        // In PriceLine mode the marker uses the single line brush. Otherwise it
                        // takes the positive or negative brush according to the latest item's
                        // direction.
                        var clr = this.settings.VwapLineDrawingMode == VwapDrawingMode.PriceLine ? this.settings.VwapLineBrush :
                              this.vwapLoader.LastVwapItem.Direction == VwapDirection.Up ? this.settings.VwapPositiveLineBrush : this.settings.VwapNegativeLineBrush;

                        var pointer = GetDrawingPricePointer(this.vwapLoader.LastVwapItem.Value,
                            this.chart.mainPriceRenderer.cashSettings.DataType, clr, stringFormat);

                        // A marker is added only when its converted value lies strictly inside the
                        // window's vertical range, so off-screen levels get no marker.
                        if (pointer.priceValue > window.FminFloatY && pointer.priceValue < window.FmaxFloatY)
                        {
                            cParams.DrawPointers.Add(pointer);
                        }
                    }

                    // Each enabled deviation with markers on yields up to two pointers, one at
                    // +value and one at -value around the VWAP line, both in the deviation's
                    // brush.
                    foreach (var deviation in this.settings.EnabledDeviations)
                    {
                        if (deviation.ShowPriceMarker)
                        {
                            var value = deviation.DeviationValueFunc(this.vwapLoader.LastVwapItem);
                            var vwapValue = VwapPriceCalculator.CalculateVwapPriceLine(this.vwapLoader.LastVwapItem, value);
                            var pointer = GetDrawingPricePointer(vwapValue, this.chart.mainPriceRenderer.cashSettings.DataType, deviation.LineBrush, stringFormat);

                            if (pointer.priceValue > window.FminFloatY && pointer.priceValue < window.FmaxFloatY)
                            {
                                cParams.DrawPointers.Add(pointer);
                            }

                            vwapValue = VwapPriceCalculator.CalculateVwapPriceLine(this.vwapLoader.LastVwapItem, -value);
                            pointer = GetDrawingPricePointer(vwapValue, this.chart.mainPriceRenderer.cashSettings.DataType, deviation.LineBrush, stringFormat);

                            if (pointer.priceValue > window.FminFloatY && pointer.priceValue < window.FmaxFloatY)
                            {
                                cParams.DrawPointers.Add(pointer);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies color theme changes to the VWAP indicator.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            // Re-applies the settings styles after the base theme update so the VWAP brushes
            // follow the new theme.
            base.ThemeChanged(applyToTable);
            this.settings.SetStyles();
        }

        /// <summary>
        /// Calculates the minimum and maximum values of the VWAP series.
        /// </summary>
        public override bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            // The base result fills the out values first. They are returned unchanged with false
            // when either recorded bound is NaN or default.
            base.FindMinMax(out min, out max, window);
            if (this.minRendererValue.IsNanOrDefault() || this.maxRendererValue.IsNanOrDefault())
            {
                return false;
            }

            // Converts the raw VWAP range into the active scale, for example relative or log.
            // Without a converter the raw values are returned.
            var converter = this.chart.cashItemSeriesSettings.ActiveConverter;

            min = converter?.Calculate(this.minRendererValue) ?? this.minRendererValue;
            max = converter?.Calculate(this.maxRendererValue) ?? this.maxRendererValue;

            return true;
        }

        /// <summary>
        /// Releases the resources used by the renderer.
        /// </summary>
        public override void Dispose()
        {
            // Clears data and alert state before the loader is disposed, because ClearData calls
            // into the loader.
            this.ClearData();
            if (this.vwapLoader != null)
            {
                this.vwapLoader.RemoveOnLoadSuccessCallback(this.OnLoaderSuccessfulLoadDataCallback);
                this.vwapLoader.RemoveOnItemUpdatedCallback(this.vwapForwardExtensionDrawer_AddOnLoadSuccessCallback);
                this.vwapLoader.RemoveOnLoadSuccessCallback(this.vwapExtender_AddOnLoadSuccessCallback);
                this.vwapLoader.Dispose();
            }

            // The line drawer is disposed, then the settings after their two handlers are removed,
            // then the forward extension builder after its Recalculated handler is removed. The
            // model handler goes last, before the base dispose.
            this.vwapLineDrawer?.Dispose();
            if (this.settings != null)
            {
                this.settings.OnRequiredSettingsChanged -= this.Settings_OnRequiredSettingsChanged;
                this.settings.OnForwardExtensionSettingsChanged -= this.Settings_OnForwardExtensionSettingsChanged;
                this.settings.Dispose();
            }

            if (this.vwapForwardExtensionDrawer != null)
            {
                this.vwapForwardExtensionDrawer.Recalculated -= this.VwapForwardExtensionDrawer_ExtendIsComplete;
                this.vwapForwardExtensionDrawer.Dispose();
            }

            if (this.chart?.Model != null)
            {
                this.chart.Model.ModelItemChanged -= this.OnModelItemChanged;
            }

            base.Dispose();
        }

        /// <summary>
        /// Gets or sets a list of setting items for the VWAP drawer.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Builds one group named by the command index: a visibility switcher first,
                // followed by every VWAP setting.
                List<SettingItem> list = [];
                var settingItems = this.settings.Settings;
                var visibleItem = new SettingItemBooleanSwitcher(DRAWING_SETTINGS_VISIBLE_ELEMENT_NAME, this.Visible)
                {
                    Text = string.Format(PLUGIN_VISIBLE_NAME_SETTINGS, loc._(this.ChartCommand.VisualName, null, RENDERERS_LOCALIZATION_CATEGORY)),
                };
                // Puts the visibility switcher into the same separator group as the general
                // settings so the two are shown together.
                SettingItem generalGroupItem = settingItems.GetItemByName(DRAWING_SETTINGS_GENERAL_SETTINGS_GROUP_NAME);
                if (generalGroupItem != null)
                {
                    visibleItem.SeparatorGroup = generalGroupItem.SeparatorGroup;
                }

                list.Add(visibleItem);
                list.AddRange(this.settings.Settings);

                // The base period selector is hidden with a custom aggregation, because LoadData
                // then ignores the base period setting and uses the custom aggregation.
                if (this.CustomHistoryAggregation != null)
                {
                    var gItem = list.GetItemByName(DRAWING_GENERAL_SETTINGS_BASE_PERIOD_SIP);
                    if (gItem != null)
                    {
                        gItem.VisibilityMode = VisibilityMode.Hidden;
                    }
                }

                // The group name is the renderer name joined with the command index, for example
                // "VWAP2" for index 2, so several VWAP renderers on one chart keep separate
                // settings.
                var drawingSettingGroup = new SettingItemGroup(this.settingsGroupName, list)
                {
                    Text = this.LocalizedRendererName,
                };

                return [drawingSettingGroup];
            }

            set
            {
                // Accepts either a list that holds this renderer's group, whose inner items are
                // applied, or a flat list, which is applied as given. The base renderer and the
                // VWAP settings always receive the same items.
                IList<SettingItem> items = null;
                if (value.TryGetItemByName(this.settingsGroupName, out var settingItem) &&
                    settingItem is SettingItemGroup sParams &&
                    sParams.Value is IList<SettingItem> settingS)
                {
                    items = settingS;
                }
                else
                {
                    var renderer = value;
                    if (renderer.TryGetItemByName(RENDERER_NAME + ChartCommand.Index, out settingItem) &&
                        settingItem is SettingItemGroup sGroup &&
                        sGroup.Value is IList<SettingItem> settingValues)
                    {
                        items = settingValues;
                    }
                }

                if (items != null)
                {
                    base.Settings = items;
                    this.settings.Settings = items;
                    return;
                }

                base.Settings = value;
                this.settings.Settings = value;
            }
        }

        /// <summary>
        /// Loads the VWAP data for the current chart and symbol.
        /// </summary>
        internal void LoadData(bool forceReload = false)
        {
            try
            {
                // Existing data and alert state are cleared before any check, so a closed symbol,
                // a missing series or a hidden renderer leaves nothing drawn.
                this.ClearData();
                if (this.chart.MainCashItemSeries == null ||
                    this.chart.MainCashItemSeries.CashItem == null ||
                    this.CurrentSymbol == null ||
                    this.CurrentSymbol.State == BusinessObjectState.Closed)
                {
                    return;
                }

                if (!this.Visible)
                {
                    return;
                }

                // The request starts at the first bar of the main series. An empty history falls
                // back to the current UTC time.
                var fromTime = this.chart.MainCashItemSeries.CashItem.historicalData.Count > 0 ?
                    this.chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.Begin].TimeLeft :
                    Core.Instance.TimeUtils.DateTimeUtcNow;

                // A custom aggregation overrides both the data type (forced to FixedDate) and the
                // aggregation. The time zone comes from the custom session template when one is
                // set, otherwise from the chart model.
                var historyParameters = new HistoryAggregationVwapParameters
                {
                    PriceType = this.settings.PriceType,
                    Period = this.settings.Period,
                    DataType = this.CustomHistoryAggregation != null ? VwapDataType.FixedDate : this.settings.DataType,
                    Aggregation = this.CustomHistoryAggregation != null ? this.CustomHistoryAggregation : this.chart.MainCashItemSeries.CashItem.historicalData.Aggregation,
                    StdCalculationType = this.settings.StandardDeviationCalcualtionType,
                    VwapCalculationType = this.settings.VwapCalculationType,
                    RollingPeriod = this.settings.VwapRollingPeriod,
                    TimeZone = this.settings.CustomSessionTemplate?.TimeZone ?? this.chart.Model.CurrentTimeZone,
                };

                this.vwapLoader.LoadData(new HistoryRequestParameters()
                {
                    ForceReload = forceReload,
                    Aggregation = new HistoryAggregationVwap(historyParameters),
                    FromTime = fromTime,
                    Symbol = this.CurrentSymbol,
                    SessionsContainer = this.CurrentSessionContainer,
                    NewBarOnSessionBoundaryType = this.chart.Model.IsResetOnSessionBoundaryEnabled,
                });

            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Clears the VWAP data.
        /// </summary>
        internal void ClearData()
        {
            this.vwapLoader.ClearData();
            // The null check lets ClearData run even when the alert object is not set.
            this.vwapAlerts?.Reset();
        }

        /// <summary>
        /// Model item changed callback.
        /// </summary>
        private void OnModelItemChanged(MvcModelItemBase<ModelDataType> a)
        {
            // Only custom session changes matter here, since they change the session boundaries
            // the VWAP request uses. Hidden renderers ignore them.
            if (a.ItemType == ModelDataType.CustomSession && this.Visible)
            {
                this.LoadData();
            }
        }

        /// <summary>
        /// Settings changed event handler.
        /// </summary>
        private void Settings_OnRequiredSettingsChanged()
        {
            // Reloads without forcing, so the loader receives ForceReload set to false.
            this.LoadData();
        }

        /// <summary>
        /// Loads successful data callback handler.
        /// </summary>
        private void OnLoaderSuccessfulLoadDataCallback()
        {
            // After a successful load the forward extensions are rebuilt, or cleared when they are
            // switched off.
            this.Extend();
        }

        /// <summary>
        /// Forward extension changed event handler.
        /// </summary>
        private void Settings_OnForwardExtensionSettingsChanged()
        {
            this.Extend();
        }

        /// <summary>
        /// Loads successful data callback handler for forward extension.
        /// </summary>
        private void vwapForwardExtensionDrawer_AddOnLoadSuccessCallback(IVwapHistoryItem previousItem)
        {
            // Runs for each updated VWAP item. It rebuilds the forward extensions, extends the
            // data without history arguments, then checks the alerts against the main series
            // history and current sessions.
            this.Extend();
            this.vwapExtender.Extend();
            this.vwapAlerts.CheckAlerts(this.chart.MainCashItemSeries.CashItem.historicalData, this.CurrentSessionContainer);
        }

        /// <summary>
        /// Loads successful data callback handler for extension.
        /// </summary>
        private void vwapExtender_AddOnLoadSuccessCallback(IVwapHistoryItem previousItem)
        {
            // After a successful load, the data extender receives the main series history and the
            // current session container.
            this.vwapExtender.Extend(this.chart.MainCashItemSeries.CashItem.historicalData, this.CurrentSessionContainer);
        }

        /// <summary>
        /// Forward extension is complete event.
        /// </summary>
        private void VwapForwardExtensionDrawer_ExtendIsComplete()
        {
            // Hands the rebuilt forward-extension areas to the line drawer so the next Draw uses
            // them.
            this.vwapLineDrawer.SetVwapAreasForwardExtensions(this.vwapForwardExtensionDrawer);
        }

        /// <summary>
        /// Sets the visibility using command.
        /// </summary>
        internal override void OnVisibleChange(bool visibility)
        {
            // Visibility goes through the chart command processor. A clone is executed, so the
            // command object this renderer keeps and mutates is not the one that runs.
            this.ChartCommand.Visibility = visibility;
            this.chart.CommandProcessor.ExecuteCommand(this.ChartCommand.Clone() as IChartCommand);
        }

        /// <summary>
        /// Extends the VWAP series.
        /// </summary>
        private void Extend()
        {
            // Forward extensions are recomputed when either the VWAP or the deviation extension is
            // on. Otherwise the existing areas are cleared so they disappear from the chart.
            if (this.settings.ShowVwapForwardExtension || this.settings.ShowDeviationsForwardExtensions)
            {
                this.vwapForwardExtensionDrawer.Recalculate(this.chart.MainCashItemSeries.CashItem.historicalData, this.CurrentSessionContainer);
            }
            else
            {
                this.vwapForwardExtensionDrawer.ClearAreas();
            }
        }

        /// <summary>
        /// Gets the VWAP value for a specified time.
        /// </summary>
        internal bool GetVwap(DateTime time, out double value)
        {
            // The output value is NaN whenever false is returned: when data is not loaded or is
            // empty, when the found index is past the end, or when the item there is not a VWAP
            // history item.
            value = double.NaN;
            if (this.vwapLoader.IsLoadedSuccessfully && this.vwapLoader.HistoricalData != null && this.vwapLoader.HistoricalData.Count > 0)
            {
                // Finds the VWAP bar for the time, counting from the beginning, and checks it
                // against Count before indexing.
                var index = VwapDataRenderer.GetIndexByTime(time, this.vwapLoader.HistoricalData, SeekOriginHistory.Begin);
                var curItem = this.vwapLoader.HistoricalData.Count > index ? this.vwapLoader.HistoricalData[index, SeekOriginHistory.Begin] as IVwapHistoryItem : null;
                if (curItem == null)
                {
                    return false;
                }

                value = curItem.Value;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Gets a price pointer for drawing.
        /// </summary>
        private DrawPricePointer GetDrawingPricePointer(double preValue, ChartCashItemSeriesDataType priceType, SolidBrush brush, StringFormat format)
        {
            // The value is positioned on the active scale, and the tag is the marker text. For
            // example, in Relative mode an input of 1.234 is converted for position and labelled
            // "1.23 %". In Log mode the label keeps the raw formatted price while the position is
            // log-converted. An unlisted type keeps the raw value with an empty tag.
            var value = preValue;
            var tag = string.Empty;
            switch (priceType)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    tag = this.CurrentSymbol.FormatPrice(preValue);
                    break;
                case ChartCashItemSeriesDataType.Relative:
                    value = this.chart.mainPriceRenderer.cashSettings.relativeDataConverter.Calculate(preValue);
                    tag = preValue.ToString("F2") + " %";
                    break;
                case ChartCashItemSeriesDataType.Log:
                    tag = this.CurrentSymbol.FormatPrice(preValue);
                    value = this.chart.mainPriceRenderer.cashSettings.logDataConverter.Calculate(preValue);
                    break;
                default:
                    break;
            }

            return new DrawPricePointer(DrawPricePointerTypeEnum.Indicator, value, brush, null, tag, null, null, format);
        }
    }
}
