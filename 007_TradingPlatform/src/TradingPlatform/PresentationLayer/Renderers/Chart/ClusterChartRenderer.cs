/*
 * Draws a volume-analysis cluster chart. For each visible bar it lays out up to two footprints of
 * per-price-level data, a thin OHLC stick and an optional candle zone, and it also draws stacked
 * imbalance zones, zero and unfinished levels, extension lines and a small info box above each
 * bar. Setting changes and history events mostly raise flags or start background tasks.
 * UpdateRequestedComponentsAsync later turns those flags into a full imbalance recalculation, an
 * incremental last-bar update or an alert check. The four content settings and two footprints
 * built in the constructor are shared by drawing, data-source selection, alert thresholds and the
 * Settings getter and setter. OnHistoryReloading and OnHistoryLoaded switch the incremental work
 * off and on through historyLoaded.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Renderer for Volume Analysis Cluster Chart type
    /// </summary>
    public sealed partial class ClusterChartRenderer : ICustomizable, IClusterChartRenderer, IThemeChanged, ICurrentSymbol, ISaveAsTemplate, ISetAsDefault, IDisposable
    {
        #region Static and constants

        public const string RENDERER_NAME = "Cluster";

        private const int DEFAULT_BAR_WIDTH_IN_PIXELS = 5;
        /// <summary>
        /// Lower bound of BarWidthPercent, both in its clamping setter and in the settings editor,
        /// and also the initial percentage set by the constructor.
        /// </summary>
        private const int SCROLLABLE_MINIMUM = 20;
        private const int SCROLLABLE_INCREMENT = 5;
        /// <summary>
        /// Upper bound of BarWidthPixels, used both by the property clamp and as the maximum of the
        /// fixed-width settings item.
        /// </summary>
        private const int SCROLLABLE_MAXIMUM_BAR_WIDTH_IN_PIXELS = 10;
        /// <summary>
        /// Used as the minimum and step of the fixed stick width item and as the step of the bar
        /// margin item.
        /// </summary>
        private const int SCROLLABLE_MINIMUM_BAR_WIDTH_IN_ITEMS = 1;
        private const int SCROLLABLE_MINIMUM_BAR_WIDTH_IN_PIXELS = 0;
        /// <summary>
        /// Upper bound of BarMargin in both the property clamp and the settings editor.
        /// </summary>
        private const int SCROLLABLE_CANDLE_CHART_BAR_MARGIN_MAXIMUM = 15;

        /// <summary>
        /// Bar width in pixels from which the full cluster is drawn when plotOutBarsEnabled is on;
        /// narrower bars get only the imbalance zones. The auto-hide rules in Draw also use it: the
        /// stick needs a width strictly greater than this value, while the candle zone accepts a
        /// width equal to it.
        /// </summary>
        public const int MIN_BAR_WIDTH_TO_TRANSFORMATION = 12; 
        #endregion

        #region Fields & Props

        /// <summary>
        /// Raised by content changes, filter changes and history reloads.
        /// UpdateRequestedComponentsAsync consumes it by starting a full imbalance recalculation,
        /// and while it is set GetAdditionalScreenHeight returns null.
        /// </summary>
        private bool needUpdateHistory;
        /// <summary>
        /// Raised when the volume analysis of a bar changes. It is consumed only in a throttle slot
        /// where no full history update is pending, so a pending recalculation always takes
        /// priority and this flag waits for a later slot.
        /// </summary>
        private bool needUpdateBar;
        /// <summary>
        /// True only while UpdateDataSourcesAsync is running its recalculation on a background
        /// task; GetAdditionalScreenHeight reports null during that time.
        /// </summary>
        private bool dataSourcesUpdating;
        /// <summary>
        /// Set by OnHistoryReloading and cleared by UpdateExtensionLines, so the next
        /// UpdateRequestedComponentsAsync call rebuilds the extension lines even before history is
        /// loaded again.
        /// </summary>
        private bool extensionLinesUpdateRequired;
        /// <summary>
        /// Throttle counter for UpdateRequestedComponentsAsync. Because the test is a
        /// post-increment against 2, the values 0, 1 and 2 fail and the fourth call passes and
        /// resets it to 0, so heavy work runs on every fourth call.
        /// </summary>
        private int drawCounter;
        private bool visible;
        private readonly Chart chart;
        private readonly FootprintImbalanceLabelPositions labelPositions;

		private ImbalanceType imbalancePOCType;

        /// <summary>
        /// Set to Diagonal by the constructor.
        /// </summary>
        internal ImbalanceType ImbalancePOCType
        {
            get => imbalancePOCType;
            set => imbalancePOCType = value;
        }

        /// <summary>
        /// Turning the renderer on refreshes the event handler's data sources so it serves the
        /// currently enabled fields. Turning it off only makes UpdateRequestedComponentsAsync and
        /// UpdateDataSourcesAsync return early.
        /// </summary>
        public bool Visible
        {
            get => visible;
            set
            {
                visible = value;
                if (value)
                {
                    UpdateVolumeAnalysisDataSources();
                }
            }
        }

        private ClusterChartRendererBarVisualization BarVisualization { get; set; }
        private ClusterChartRendererBarSizeMode BarSizeMode { get; set; }
        /// <summary>
        /// Clamped to 20..100, so a stored value of 150 becomes 100 and 5 becomes 20.
        /// </summary>
        private int BarWidthPercent { get; set => field = Math.Clamp(value, SCROLLABLE_MINIMUM, 100); }
        /// <summary>
        /// Clamped to 1..10 pixels.
        /// </summary>
        private int BarWidthPixels { get; set => field = Math.Clamp(value, 1, SCROLLABLE_MAXIMUM_BAR_WIDTH_IN_PIXELS); }
        /// <summary>
        /// Clamped to 0..15 pixels. Draw subtracts it from every bar width before laying out the
        /// footprints.
        /// </summary>
        private int BarMargin { get; set => field = Math.Clamp(value, 0, SCROLLABLE_CANDLE_CHART_BAR_MARGIN_MAXIMUM); }

        /// <summary>
        /// When false, CanDrawFullForCurrentBarWidth returns true at any width, so even very narrow
        /// bars get the full cluster.
        /// </summary>
        private bool plotOutBarsEnabled;
        private ClusterChartRendererBarPlacement barPlacement;
        private ClusterChartRendererCandleZoneVisualization candleZoneVisualization;
        private ClusterChartRendererCandleZonePlacement candleZonePlacement;
        /// <summary>
        /// When true, the OHLC stick is drawn only for bars wider than
        /// MIN_BAR_WIDTH_TO_TRANSFORMATION after the margin is removed.
        /// </summary>
        private bool autoHideBars;
        /// <summary>
        /// When true, the candle zone is drawn only for bars at least
        /// MIN_BAR_WIDTH_TO_TRANSFORMATION wide after the margin is removed.
        /// </summary>
        private bool autoHideCandleZone;
        /// <summary>
        /// Copied into VolumeProfileRendererData for every bar. The settings item that stores it
        /// uses the DRAW_ONLY_IMBALANCE key.
        /// </summary>
        private bool includeEmptyLevels;
        /// <summary>
        /// Adds a bar-duration line at the bottom of each info box. The settings item that stores
        /// it uses the NotifySignal key.
        /// </summary>
        private bool drawBarDuration;
        /// <summary>
        /// Shared by every info box line: centred, single line, and trimmed with an ellipsis, so
        /// long values shorten instead of spilling into neighbouring bars.
        /// </summary>
        private readonly StringFormat imbalancesStringFormat;
        /// <summary>
        /// Written by DrawInfoBox as one or three times the current tick size, depending on the
        /// available width, and returned by GetAdditionalScreenHeight.
        /// </summary>
        private double imbalancesScreenHeight;
        private readonly ClusterChartFilterSettings settings;
        private readonly ClusterChartInfoBox infoBox;
        private readonly ImbalanceDataManager imbalanceDataManager;
        private readonly ClusterChartEventHandler eventHandler;
        private readonly ClusterChartLastBarInfo lastBarInfo;
        /// <summary>
        /// Raised together with needUpdateBar on volume analysis updates. It runs CheckAlerts once
        /// per raise, and only after history has loaded.
        /// </summary>
        private bool needUpdateSourcesData;

        /// <summary>
        /// Maps each enabled field to the set of its enabled alert settings.
        /// UpdateOnAlertThresholds rebuilds it from scratch and CheckAlerts reads it.
        /// </summary>
        private readonly ConcurrentDictionary<VolumeAnalysisField, HashSet<VolumeProfileAlertSettings>> onAlertThresholds;
        /// <summary>
        /// For each alert, the prices that have already fired on the current bar. Clearing it on
        /// every new history item lets each price alert once per bar.
        /// </summary>
        private readonly ConcurrentDictionary<VolumeProfileAlertSettings, HashSet<double>> alertTimesForPriceLevel;

        /// <summary>
        /// Receives six line settings: the four content ones plus the general content line settings
        /// of both footprints. It is refreshed on background tasks started by UpdateExtensionLines.
        /// </summary>
        private readonly ExtensionLinesManager extensionsLinesManager;

        /// <summary>
        /// One renderer instance is reused for every bar; DrawVA hands it a freshly built data
        /// object each time.
        /// </summary>
        private readonly VolumeProfileRenderer volumeProfileRenderer = new();
        /// <summary>
        /// Holds footprint1Default at index 0 and footprint2Default at index 1. The
        /// CenteredOnCluster layout in DrawVA relies on this order to put the stick after the first
        /// footprint.
        /// </summary>
        private readonly List<VolumeProfileFootprint> _volumeProfileFootprints;
        /// <summary>
        /// Each of the four line settings is passed to exactly one content settings object, in
        /// matching order.
        /// </summary>
        private readonly ExtensionLineSettings extensionLines1;
        private readonly ExtensionLineSettings extensionLines2;
        private readonly ExtensionLineSettings extensionLines3;
        private readonly ExtensionLineSettings extensionLines4;

        /// <summary>
        /// Contents 1 and 2 belong to footprint1Default, and contents 3 and 4 to footprint2Default.
        /// Only footprint1Content1 is explicitly enabled in the constructor.
        /// </summary>
        private readonly VolumeProfileContentSettings footprint1Content1;
        private readonly VolumeProfileContentSettings footprint2Content1;
        private readonly VolumeProfileContentSettings footprint3Content1;
        private readonly VolumeProfileContentSettings footprint4Content1;

        private readonly VolumeProfileFootprint footprint1Default;
        private readonly VolumeProfileFootprint footprint2Default;

        private bool useScalingFontForContents;
        private bool historyLoaded;
        /// <summary>
        /// Brush and pen pairs keyed by candle colour. Draw empties the cache once it holds three
        /// colours, and Dispose empties it too.
        /// </summary>
        private readonly Dictionary<Color, ColorResource> candleStickCache;

        #endregion

        /// <summary>
        /// Raised by the Settings setter after any of the six footprint content groups has been
        /// applied.
        /// </summary>
        public event Action OnContentsSettingsChanged;
        /// <summary>
        /// Each of these enable and field setters ignores an unchanged value. That avoids
        /// recomputing the data sources and alert thresholds and starting another extension line
        /// task. On a real change the data sources are refreshed first, then the alert thresholds,
        /// and the extension line update goes last.
        /// </summary>
        public bool FirstFootprintFirstContentEnabled
        {
            get => footprint1Content1.Enabled;
            set
            {
                if (value == footprint1Content1.Enabled)
                {
                    return;
                }

                footprint1Content1.Enabled = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Maps to footprint2Content1, the second content of footprint1Default.
        /// </summary>
        public bool FirstFootprintSecondContentEnabled
        {
            get => footprint2Content1.Enabled;
            set
            {
                if (value == footprint2Content1.Enabled)
                {
                    return;
                }

                footprint2Content1.Enabled = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Maps to footprint3Content1, the first content of footprint2Default.
        /// </summary>
        public bool SecondFootprintFirstContentEnabled
        {
            get => footprint3Content1.Enabled;
            set
            {
                if (value == footprint3Content1.Enabled)
                {
                    return;
                }

                footprint3Content1.Enabled = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Maps to footprint4Content1, the second content of footprint2Default.
        /// </summary>
        public bool SecondFootprintSecondContentEnabled
        {
            get => footprint4Content1.Enabled;
            set
            {
                if (value == footprint4Content1.Enabled)
                {
                    return;
                }

                footprint4Content1.Enabled = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Changing a field also changes which volume analysis data the event handler must supply
        /// and which alerts apply, hence the same three refresh calls as the enable setters.
        /// </summary>
        public VolumeAnalysisField FirstFootprintFirstContentField
        {
            get => footprint1Content1.Field;
            set
            {
                if (value == footprint1Content1.Field)
                {
                    return;
                }

                footprint1Content1.Field = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Maps to footprint2Content1, whose default field is Delta.
        /// </summary>
        public VolumeAnalysisField FirstFootprintSecondContentField
        {
            get => footprint2Content1.Field;
            set
            {
                if (value == footprint2Content1.Field)
                {
                    return;
                }

                footprint2Content1.Field = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Maps to footprint3Content1, whose default field is SellVolume.
        /// </summary>
        public VolumeAnalysisField SecondFootprintFirstContentField
        {
            get => footprint3Content1.Field;
            set
            {
                if (value == footprint3Content1.Field)
                {
                    return;
                }

                footprint3Content1.Field = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Maps to footprint4Content1, whose default field is BuyVolume.
        /// </summary>
        public VolumeAnalysisField SecondFootprintSecondContentField
        {
            get => footprint4Content1.Field;
            set
            {
                if (value == footprint4Content1.Field)
                {
                    return;
                }

                footprint4Content1.Field = value;
                UpdateVolumeAnalysisDataSources();
                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
        }

        /// <summary>
        /// Pushes the flag to every content and to the general content of both footprints. It must
        /// be assigned only after _volumeProfileFootprints exists, which is why the constructor
        /// sets it late.
        /// </summary>
        private bool UseScalingFontForContents
        {
            get => useScalingFontForContents;
            set
            {
                useScalingFontForContents = value;
                foreach (VolumeProfileFootprint footprint in _volumeProfileFootprints)
                {
                    foreach (VolumeProfileContentSettings content in footprint.ContentSettings)
                    {
                        content.UseScalingFont = value;
                    }

                    footprint.GeneralContentSettings.UseScalingFont = value;
                }
            }
        }

        /// <summary>
        /// Each assignment builds a new brush. DrawInfoBox uses that brush for the duration text,
        /// and both the theme handler and the Settings setter assign it.
        /// </summary>
        private Color BarDurationColor
        {
            get => barDurationColor;
            set
            {
                barDurationColor = value;
                durationTextBrush = new SolidBrush(barDurationColor);
            }
        }

        /// <summary>
        /// Forwarded to the filter settings. CheckAlerts reads this symbol to format prices and to
        /// name the alert source when an alert fires.
        /// </summary>
        public Symbol CurrentSymbol
        {
            get => symbol;
            set
            {
                symbol = value;
                if (settings != null)
                {
                    settings.CurrentSymbol = symbol;
                }
            }
        }
        private Symbol symbol;

        /// <summary>
        /// The setter detaches the handlers from the previous series before replacing it, so
        /// switching series does not leave two subscriptions on the same events. Assigning null
        /// leaves no handlers attached.
        /// </summary>
        private HistoricalData HistoricalData
        {
            get => historicalData;
            set
            {
                RemoveHandlers();
                historicalData = value;
                if (historicalData != null)
                {
                    AddHandlers();
                }
            }
        }
        private HistoricalData historicalData;
        private Color barDurationColor;
        private Brush durationTextBrush;
        private bool showBarDurationLabel;

        #region Constructors

        /// <summary>
        /// The construction order matters. The filter settings come first because the imbalance
        /// manager takes them. The content settings must exist before the footprints that hold
        /// them, and the footprint list before UseScalingFontForContents iterates it. Saved
        /// defaults are applied only once every object they touch exists, and the theme is applied
        /// last.
        /// </summary>
        public ClusterChartRenderer(Chart chart)
        {
            this.chart = chart;
            settings = new ClusterChartFilterSettings();
            // Any filter change only marks the history for recalculation; the actual work happens
            // in UpdateRequestedComponentsAsync.
            settings.OnSettingsChanged(OnFilterSettingsChanged);
            imbalanceDataManager = new ImbalanceDataManager(settings);
            ImbalancePOCType = ImbalanceType.Diagonal;
            onAlertThresholds = new ConcurrentDictionary<VolumeAnalysisField, HashSet<VolumeProfileAlertSettings>>();
            alertTimesForPriceLevel = new ConcurrentDictionary<VolumeProfileAlertSettings, HashSet<double>>();
            // The event handler supplies the data source list, the per-time minimum and maximum
            // values used for custom colouring, and its own settings group. It starts in Session
            // calculation mode.
            eventHandler = new ClusterChartEventHandler() { CalculationMode = ClusterChartCalculationMode.Session };
            labelPositions = new FootprintImbalanceLabelPositions();
            imbalancesStringFormat = new StringFormat()
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap
            };

            // Full cluster drawing starts gated by bar width.
            plotOutBarsEnabled = true;

            BarVisualization = ClusterChartRendererBarVisualization.Candle;
            BarSizeMode = ClusterChartRendererBarSizeMode.Percentage;
            barPlacement = ClusterChartRendererBarPlacement.Left;
            // The percentage width starts at its minimum of 20 percent.
            BarWidthPercent = SCROLLABLE_MINIMUM;
            BarWidthPixels = 5;
            BarMargin = 0;
            candleZoneVisualization = ClusterChartRendererCandleZoneVisualization.None;
            candleZonePlacement = ClusterChartRendererCandleZonePlacement.Full;

            autoHideBars = true;
            autoHideCandleZone = true;
            includeEmptyLevels = false;
            drawBarDuration = false;
            showBarDurationLabel = true;

            extensionLines1 = new ExtensionLineSettings();
            extensionLines2 = new ExtensionLineSettings();
            extensionLines3 = new ExtensionLineSettings();
            extensionLines4 = new ExtensionLineSettings();

            // The first argument numbers the contents 1 to 4 in footprint order. Labels and
            // scaling font are not offered, while custom colouring is allowed for all four.
            footprint1Content1 = new VolumeProfileContentSettings(1, extensionLines1)
            {
                Enabled = true,
                Field = VolumeAnalysisField.Volume,
                AllowUseScalingFont = false,
                AllowLabels = false,
                AllowCustomColoringManager = true
            };

            footprint2Content1 = new VolumeProfileContentSettings(2, extensionLines2)
            {
                Field = VolumeAnalysisField.Delta,
                AllowUseScalingFont = false,
                AllowLabels = false,
                AllowCustomColoringManager = true
            };

            footprint3Content1 = new VolumeProfileContentSettings(3, extensionLines3)
            {
                Field = VolumeAnalysisField.SellVolume,
                AllowUseScalingFont = false,
                AllowLabels = false,
                AllowCustomColoringManager = true
            };

            footprint4Content1 = new VolumeProfileContentSettings(4, extensionLines4)
            {
                Field = VolumeAnalysisField.BuyVolume,
                AllowUseScalingFont = false,
                AllowLabels = false,
                AllowCustomColoringManager = true
            };

            // Both enable and field changes go to OnContentChanged. That marks the history for
            // recalculation and decides whether only stacked zones need computing.
            footprint1Content1.EnableChanged += OnContentChanged;
            footprint2Content1.EnableChanged += OnContentChanged;
            footprint3Content1.EnableChanged += OnContentChanged;
            footprint4Content1.EnableChanged += OnContentChanged;

            footprint1Content1.FieldChanged += OnContentChanged;
            footprint2Content1.FieldChanged += OnContentChanged;
            footprint3Content1.FieldChanged += OnContentChanged;
            footprint4Content1.FieldChanged += OnContentChanged;

            // Both footprints get their custom cell colours from GetCustomColoringValue.
            footprint1Default = new VolumeProfileFootprint(true);
            footprint2Default = new VolumeProfileFootprint(true);
            footprint1Default.GetCustomColor = GetCustomColoringValue;
            footprint2Default.GetCustomColor = GetCustomColoringValue;

            // This fixes which contents each footprint draws and the order in which they appear
            // within it.
            footprint1Default.ContentSettings.Add(footprint1Content1);
            footprint1Default.ContentSettings.Add(footprint2Content1);
            footprint2Default.ContentSettings.Add(footprint3Content1);
            footprint2Default.ContentSettings.Add(footprint4Content1);

            footprint1Default.GeneralContentSettings.AllowUseScalingFont = false;
            footprint2Default.GeneralContentSettings.AllowUseScalingFont = false;

            // The list order defines footprint index 0 and 1 for every loop that walks the
            // footprints.
            _volumeProfileFootprints = [footprint1Default, footprint2Default];

            // Set here, after the list exists, because the setter walks every footprint's
            // contents.
            UseScalingFontForContents = true;

            // Enables forced volume-analysis aggregation on the chart's series settings. The
            // Settings setter can switch it off again through VA_AVAILABLE_IN_VFC.
            chart.cashItemSeriesSettings.AllowVolumeAnalysisForcedAggregationLevel = true;

            infoBox = new ClusterChartInfoBox();
            lastBarInfo = new ClusterChartLastBarInfo(infoBox);
            // The two general content line settings are read from the footprints, so the
            // footprints must already be built at this point.
            extensionsLinesManager = new ExtensionLinesManager(new[] { extensionLines1, extensionLines2, extensionLines3, extensionLines4, footprint1Default.GeneralContentSettings.ExtensionLineSettings, footprint2Default.GeneralContentSettings.ExtensionLineSettings });
            candleStickCache = new Dictionary<Color, ColorResource>();

            // A null result from Load means there are no saved defaults, and the values assigned
            // above stay in effect.
            ClusterChartDefaultSettingsManager.Instance.Initialize(false);
            var defaultSettings = ClusterChartDefaultSettingsManager.Instance.Load();
            if (defaultSettings != null)
            {
                Settings = defaultSettings;
            }
            // Applies the current theme to the filter settings and footprints and sets the bar
            // duration colour.
            OnThemeChanged();
        }
        #endregion
        #region Visual state

        /// <summary>
        /// True when a bar is too narrow for the full cluster, the imbalance filter is enabled, and
        /// the imbalance manager has finished its full calculation.
        /// </summary>
        public bool CanDrawOnlyImbalanceForCurrentBarWidth(int barWidth)
        {
            return !CanDrawFullForCurrentBarWidth(barWidth) && settings.Enabled && imbalanceDataManager.IsFullUpdated;
        }

        /// <summary>
        /// With plotting gated by width, a bar of 11 pixels returns false and one of 12 pixels
        /// returns true.
        /// </summary>
        public bool CanDrawFullForCurrentBarWidth(int barWidth)
        {
            if (!plotOutBarsEnabled)
            {
                return true;
            }
            return barWidth >= MIN_BAR_WIDTH_TO_TRANSFORMATION;
        }
        #endregion

        #region data updating

        /// <summary> Update data by task if needed </summary>
        internal void UpdateRequestedComponentsAsync()
        {
            // Nothing is recalculated while the renderer is hidden, so pending flags survive until
            // it becomes visible.
            if (!Visible)
            {
                return;
            }

            // History and bar updates, as well as alert checks, wait for OnHistoryLoaded.
            // Extension lines and time-data clean-up run regardless.
            if (historyLoaded)
            {
                // A full recalculation and an incremental update never run in the same slot. The
                // full one wins, and needUpdateBar stays set for a later slot.
                if (drawCounter++ > 2)
                {
                    drawCounter = 0;
                    if (needUpdateHistory)
                    {
                        // The flag is cleared before the task starts, so a new request that
                        // arrives during the background run is kept for the next slot.
                        needUpdateHistory = false;
	                    Task.Factory.StartNew(HistoryUpdateEventHandlerAsync);
                    }
                    else if (needUpdateBar)
                    {
	                    needUpdateBar = false;
	                    // Runs synchronously on the calling thread, unlike the full recalculation.
	                    UpdateLastBars();
                    }
                }
                if (needUpdateSourcesData)
                {
                    // The flag is cleared after the check, once per raise.
                    CheckAlerts();
                    needUpdateSourcesData = false;
                }
            }
            if (extensionLinesUpdateRequired)
            {
                // Only a reload sets this flag; everything else calls UpdateExtensionLines
                // directly.
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
            // Runs on every visible call, independent of the throttle.
            eventHandler?.CleanUpTimeData();
        }

        /// <summary> Update history properties </summary>
        private void UpdateDataSourcesAsync()
        {
            // Runs on a thread-pool task. It quietly does nothing when the chart has no history
            // yet.
            if (chart?.MainCashItemSeries?.CashItem?.historicalData == null)
            {
                return;
            }

            if (Visible)
            {
                dataSourcesUpdating = true;
                // Uses the custom tick size when the model enables it, otherwise the symbol's own
                // tick size.
                var tickSize = chart.Model.UseCustomTickSize ? chart.Model.CustomTickSize : chart.Model.Symbol.TickSize;
                // Recomputes imbalances over the whole history with the chart's custom step, and
                // dataSourcesUpdating brackets this call.
                imbalanceDataManager?.UpdateHistoryItemDataSources(chart.MainCashItemSeries.CashItem.historicalData, tickSize, chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep);
                dataSourcesUpdating = false;
            }
        }

        /// <summary>
        /// Incrementally extends the imbalance data after a full calculation exists. Bars are
        /// reprocessed from LastUpdatedBarIndex to the end, so the bar that was last on the
        /// previous pass is recomputed with its new volume data along with any bars appended since.
        /// </summary>
        private void UpdateLastBars()
        {
            if (!historyLoaded || !imbalanceDataManager.IsFullUpdated)
            {
                return;
            }

            if (chart?.MainCashItemSeries?.CashItem?.historicalData != null && chart.MainCashItemSeries.CashItem.historicalData.Count > 0)
            {
                // The previous bar is the one just before the first bar to update. For example,
                // with 100 bars and LastUpdatedBarIndex 98, prev is bar 97 and the loop updates
                // bars 98 and 99.
                var prev = chart.MainCashItemSeries.CashItem.historicalData.Count > imbalanceDataManager.LastUpdatedBarIndex - 1
                    ? chart.MainCashItemSeries.CashItem.historicalData[imbalanceDataManager.LastUpdatedBarIndex - 1, SeekOriginHistory.Begin]
                    : null;

                // In the custom case this uses CurrentSymbolTickSize, where UpdateDataSourcesAsync
                // uses CustomTickSize.
                var tickSize = chart.Model.UseCustomTickSize ? chart.Model.CurrentSymbolTickSize : chart.Model.Symbol.TickSize;

                for (int index = imbalanceDataManager.LastUpdatedBarIndex; index < chart.MainCashItemSeries.CashItem.historicalData.Count; index++)
                {
                    IHistoryItem item = chart.MainCashItemSeries.CashItem.historicalData[index, SeekOriginHistory.Begin];
                    imbalanceDataManager.UpdateImbalance(item, prev, index, tickSize, chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep, false);
                    prev = item;
                }
                // Stacked imbalances are merged once, after all the updated bars have been
                // processed.
                imbalanceDataManager.ConsolidateStackedImbalances();
            }
        }


        #endregion

        #region drawing

        /// <summary> Draw on graphics </summary>
        public void Draw(Graphics gr, ChartWindow window, int scX, double curX, int leftBorder, int barW, ChartCashItemSeries cashItemSeries, Color barUpColor, Color barDownColor, Color dojiColor)
        {
            // Bars aggregated by volume cannot be clustered, so only a centred warning in the
            // theme's warning colour is drawn.
            if (cashItemSeries?.CashItem?.historicalData?.Aggregation is HistoryAggregationVolume)
            {
                gr.DrawString(loc._(VOLUME_AGGREGATION_NOT_SUPPORTED), chart.Font, new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor), window.ClientRectangle, Utils.StringFormatCenterCenter);
                return;
            }

            // The visible bars' screen cache, ordered oldest first; the loops below walk it from
            // its last entry down to its first.
            var curCacheRange = cashItemSeries.ChartScreenData;

            var clientRectangle = window.ClientRectangle;
            int bottomY = clientRectangle.Bottom;
            // Example: a bar width of 30 with a margin of 5 leaves 25 pixels for footprints, stick
            // and candle zone.
            int updatedBarWidth = barW - BarMargin;
            var tickSize = chart.Model.CurrentSymbolTickSize;
            var step = tickSize;
            float level_size = 10;
            // Works out the price step of one footprint row and that row's height in pixels. The
            // height falls back to 10 pixels when it cannot be measured.
            switch (chart.cashItemSeriesSettings.DataType)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    // Example: with a tick of 0.25, a custom step of 2 and a forced aggregation of
                    // 1, the step is 0.5. If the symbol's minimum volume-analysis tick size is 1,
                    // the step is raised to 1 before the aggregation is applied.
                    step = tickSize * chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep;
                    if (!double.IsNaN(chart.Model.Symbol.MinVolumeAnalysisTickSize) && step < chart.Model.Symbol.MinVolumeAnalysisTickSize)
                        step = chart.Model.Symbol.MinVolumeAnalysisTickSize; //Adjust step for min tick size
                    step *= cashItemSeries.VolumeAnalysisForcedAggregationLevel;
                    // On a linear axis the row height is simply the screen distance between two
                    // prices one step apart.
                    level_size = Math.Abs((float)(window.PointsConverter.GetScreenYFast(step + 1, bottomY) - window.PointsConverter.GetScreenYFast(1, bottomY))); //VA level height dynamic adjust to zoom
                    break;
                case ChartCashItemSeriesDataType.Relative:
                case ChartCashItemSeriesDataType.Log:
                    // On relative and log axes the screen distance per price is not constant, so
                    // it is measured on the newest bar that is not a hole and has a distinct open
                    // and close. Example: open 100, close 101 and tick 0.25 give 4 levels; if
                    // those prices are 42 pixels apart, integer division gives 10 pixels per
                    // level. In these modes step stays one tick.
                    for (int pointID = curCacheRange.Count-1; pointID >= 0; pointID--) //Try to use the nearest available value
                    {
                        if(curCacheRange[pointID].Hole || curCacheRange[pointID].Close == curCacheRange[pointID].Open)
                            continue;

                        ChartSeriesDataConverter fmt = chart.cashItemSeriesSettings.relativeDataConverter;
                        if (chart.cashItemSeriesSettings.DataType == ChartCashItemSeriesDataType.Log)
                            fmt = chart.cashItemSeriesSettings.logDataConverter;

                        // The cached values are in axis units, so they are converted back to
                        // prices before counting tick levels, while the screen positions use the
                        // cached values directly.
                        double close = fmt.Revert(curCacheRange[pointID].Close);
                        double open = fmt.Revert(curCacheRange[pointID].Open);
                        int levels = (int)Math.Round(Math.Abs(close - open)/ tickSize);
                        int closeY = (int)window.PointsConverter.GetScreenYFast(curCacheRange[pointID].Close, bottomY);
                        int openY = (int)window.PointsConverter.GetScreenYFast(curCacheRange[pointID].Open, bottomY);

                        if (levels <= 0) continue;

                        level_size = Math.Abs(closeY - openY) / levels;
                        break;
                    }
                    break;
            }
            // Rounded to whole pixels for footprint rows and for the info box offset; level_size
            // itself stays fractional for the stick geometry.
            int levelHeight = (int)Math.Round((double)level_size);

            var historyType = cashItemSeries.CashItem;
            // Bars of a one-tick last-price aggregation get footprints but no stick or candle
            // zone, because the drawing helpers are skipped for them.
            bool ticksPrice = historyType != null && historyType.historicalData.Aggregation.Name == LAST_PRICE_AGGREGATION_NAME && historyType.historicalData.Aggregation.GetPeriod == Period.TICK1;

            var volumeAnalysisDrawingHelpers = new List<VABarDrawingData>();
            // In percentage mode the stick takes at most a fifth of the bar, computed with integer
            // arithmetic. For example, 27 pixels at 50 percent gives 27/5 = 5, 5*50 = 250 and
            // 250/100 = 2. Fixed mode uses BarWidthPixels, and None gives 0.
            float barStickWidth = BarVisualization != ClusterChartRendererBarVisualization.None
                ? BarSizeMode == ClusterChartRendererBarSizeMode.Percentage ? updatedBarWidth / 5 * BarWidthPercent / 100 : BarWidthPixels
                : 0;
            // Even widths of 3 or more lose one pixel, so a width of 4 becomes 3 and the wick
            // drawn at barX plus half the width falls on the middle column.
            if (barStickWidth >= 3 && barStickWidth % 2 == 0)
            {
                barStickWidth -= 1;
            }

            ClusterChartStackedZonesData eventsData = null;
            // Imbalance overlays are prepared only when the filter is on and the manager has
            // finished a full calculation. They are drawn even on bars too narrow for the full
            // cluster.
            if (settings.Enabled && imbalanceDataManager.IsFullUpdated)
            {
                settings.LevelMultiBrush = new MultiModeBrush(Color.Empty, 2);
                // The time span of the visible bars, used to skip zones that lie entirely outside
                // the screen.
                long firstBarTicks = curCacheRange[0].Time;
                long lastBarTicks = curCacheRange[curCacheRange.Count - 1].Time;
                // Half a row is passed as the vertical padding, so stacked zones cover the full
                // rows of their top and bottom prices.
                int zoneMargin = levelHeight / 2;
                if (settings.ShowStackedImbalanceZones)
                {
                    foreach (var stacked in imbalanceDataManager.StackedHistoryZones)
                    {
                        // Zones are skipped when they lie fully above or below the visible price
                        // range, or end before the first visible bar, or start after the last one.
                        if (stacked.BottomPrice > window.FmaxFloatY || stacked.TopPrice < window.FminFloatY || stacked.RightTime < firstBarTicks || stacked.LeftTime > lastBarTicks)
                            continue;
                        var imbalanceStyle = settings.SortedImbalanceLevelStyles[stacked.ImbalanceColoringIndex];
                        var brush = stacked.Type == ImbalanceZoneType.Buy ? imbalanceStyle.MultiBrush.BuyBrush : imbalanceStyle.MultiBrush.SellBrush;
                        // The bar width is passed as the horizontal shift, so each zone starts to
                        // the right of the bar where it begins.
                        RenderStackedZoneData(gr, window, stacked, brush, updatedBarWidth, zoneMargin, bottomY);
                    }

                    // Real-time zones are culled and drawn exactly like the historical ones.
                    foreach (var stacked in imbalanceDataManager.StackedRealTimeZones)
                    {
                        if (stacked.BottomPrice > window.FmaxFloatY || stacked.TopPrice < window.FminFloatY || stacked.RightTime < firstBarTicks || stacked.LeftTime > lastBarTicks)
                            continue;
                        var imbalanceStyle = settings.SortedImbalanceLevelStyles[stacked.ImbalanceColoringIndex];
                        var brush = stacked.Type == ImbalanceZoneType.Buy ? imbalanceStyle.MultiBrush.BuyBrush : imbalanceStyle.MultiBrush.SellBrush;
                        RenderStackedZoneData(gr, window, stacked, brush, updatedBarWidth, zoneMargin, bottomY);
                    }
                }
                // OnContentChanged turns this on when no enabled content shows buy or sell volume;
                // in that case only the stacked zones above are used.
                if (!imbalanceDataManager.OnlyCalculateStackedZones)
                {
                    Brush zeroBrush = null;
                    Pen zeroPen = null;
                    Brush unawailabeTextBrush = null;
                    Pen unawailablePen = null;
                    // Each pair stays null unless its option is shown, and the resulting zones
                    // data carries both pairs to the footprint renderer.
                    if (settings.ShowZeroLevel)
                    {
                        zeroBrush = settings.ZeroTextBrush;
                        zeroPen = settings.ZeroBackPen;
                    }
                    if (settings.ShowUnfinishedLevel)
                    {
                        unawailabeTextBrush = settings.UnfinishedTextBrush;
                        unawailablePen = settings.UnfinishedBackPen;
                    }
                    eventsData = new ClusterChartStackedZonesData(zeroBrush, zeroPen, unawailabeTextBrush, unawailablePen);

                    // Creates one entry per visible bar time that has zero or unfinished data and
                    // copies that bar's flags into it.
                    foreach (var zero in imbalanceDataManager.ZeroAndUnfinishedImbalances.Where(t => t.Key >= curCacheRange.First().Time && t.Key <= curCacheRange.Last().Time))
                    {
                        if (!eventsData.Bars.TryGetValue(zero.Key, out var v))
                        {
                            eventsData.Bars[zero.Key] = v = new BarBasedZones();
                            if (imbalanceDataManager.ZeroAndUnfinishedImbalances.TryGetValue(zero.Key, out var saved))
                            {
                                v.HasTopUnfinishedAuction = saved.HasTopUnfinishedAuction;
                                v.HasBottomUnfinishedAuction = saved.HasBottomUnfinishedAuction;
                                v.TopZero = saved.TopZero;
                                v.BottomZero = saved.BottomZero;
                            }
                        }
                    }

                    // Adds imbalance label data to the entry that the previous loop created for
                    // the same bar time, taking the buy or sell text colour from the zone's style.
                    foreach (var stacked in imbalanceDataManager.HistoryZones.Where(t => t.Key >= curCacheRange.First().Time && t.Key <= curCacheRange.Last().Time))
                    {
                        foreach (var imbalance in stacked.Value)
                        {
                            var imbalanceStyle = settings.SortedImbalanceLevelStyles[imbalance.ImbalanceColoringIndex];
                            var color = imbalance.Type == ImbalanceZoneType.Buy ? imbalanceStyle.BuyTextColor : imbalanceStyle.SellTextColor;
                            eventsData.Bars.TryGetValue(stacked.Key, out var v);
                            v.Zones.Add(new ImbalanceLabelData(imbalance.Type, imbalance.BottomPrice, imbalance.TopPrice, color, imbalanceStyle.UseScalingFont, imbalanceStyle.FontManager, imbalanceStyle.UseTextColor));
                        }
                    }
                    foreach (var stacked in imbalanceDataManager.RealTimeZones.Where(t => t.Key >= curCacheRange.First().Time && t.Key <= curCacheRange.Last().Time))
                    {
                        foreach (var imbalance in stacked.Value)
                        {
                            var imbalanceStyle = settings.SortedImbalanceLevelStyles[imbalance.ImbalanceColoringIndex];
                            var color = imbalance.Type == ImbalanceZoneType.Buy ? imbalanceStyle.BuyTextColor : imbalanceStyle.SellTextColor;
                            eventsData.Bars.TryGetValue(stacked.Key, out var v);
                            v.Zones.Add(new ImbalanceLabelData(imbalance.Type, imbalance.BottomPrice, imbalance.TopPrice, color, imbalanceStyle.UseScalingFont, imbalanceStyle.FontManager, imbalanceStyle.UseTextColor));
                        }
                    }
                }
            }

            // Narrow bars stop here, after the stacked zones; extension lines, footprints, sticks
            // and candle zones are not drawn.
            if (!CanDrawFullForCurrentBarWidth(barW))
            {
                return;
            }
            //Draw extension lines
            if (extensionsLinesManager.IsUpdated)
            {
                // Each line starts three pixels short of one bar width to the right of its start
                // time. A start left of the view is moved 50 pixels beyond the left edge, and an
                // end of long.MaxValue means the line runs 50 pixels past the right edge. Lines
                // shorter than one bar width are not drawn.
                foreach (var levelLineInfo in extensionsLinesManager.ExtensionsLinesInfo)
                {
                    if (levelLineInfo.IsValid == false)
                        continue;

                    int screenY = (int)window.PointsConverter.GetScreenYFast(levelLineInfo.Price, bottomY);
                    int lineStartScreenX = (int)(window.PointsConverter.GetScreenX(levelLineInfo.TimeStart, null) + barW - 3);

                    if (clientRectangle.Left > lineStartScreenX)
                        lineStartScreenX = clientRectangle.Left - 50;

                    var screenX = levelLineInfo.TimeEnd == long.MaxValue
                        ? clientRectangle.Right + 50
                        : (int)window.PointsConverter.GetScreenX(levelLineInfo.TimeEnd, null);

                    var lineEndScreenX = screenX;
                    if (lineEndScreenX - lineStartScreenX >= barW)
                    {
                        gr.DrawLine(levelLineInfo.Pen, lineStartScreenX, screenY, lineEndScreenX, screenY);
                    }
                }
            }


            // Prices mark row centres, so each edge is pushed out by half a row to cover the full
            // cells.
            double delta = level_size / 2;
            // Walks from newest to oldest, and curX moves left by scX for every bar including
            // holes. The caller's curX is therefore the position of the newest bar.
            for (int bar = curCacheRange.Count - 1; bar >= 0; --bar)
            {
                ChartCashItemSeriesCacheScreenData item = curCacheRange[bar];
                if (item.Hole)
                {
                    curX -= scX;
                    continue;
                }
                // convert bar in to step range
                var m = Utils.RoundToIncrement(item.Close, step);
                var o = Utils.RoundToIncrement(item.Open, step);
                var h = Utils.RoundToIncrement(item.High, step);
                var l = Utils.RoundToIncrement(item.Low, step);

                // gown means open above close, fallen means open below close, and wick means the
                // two are equal.
                bool gown = item.Open > item.Close;
                bool fallen = item.Open < item.Close;
                bool wick = item.Open == item.Close;

                // Example: with a step of 0.5, an open of 100.2 and a close of 100.1 both snap to
                // 100.0. The bar is gown, so the open moves up to 100.5 and the body spans one
                // row.
                if (o == m && !wick) // Candles with small line beetween Open and Close values need a minimum of 1 tick to be drawn in the cluster.
                {
                    if (gown) o += step;
                    if (fallen) m += step;
                }

                // Screen Y grows downward. For a gown bar the close edge moves down and the open
                // edge up by half a row; for a fallen bar the close moves up and the open down.
                int close = (int)(window.PointsConverter.GetScreenYFast(m, bottomY) + (gown ? 1 : -1) * delta);
                int open = (int)(window.PointsConverter.GetScreenYFast(o, bottomY) - ((fallen || wick) ? -1 : 1) * delta);
                // High and low are extended by half a row outward, then clamped so the wick never
                // ends inside the body.
                int high = (int)(window.PointsConverter.GetScreenYFast(h, bottomY) - delta);
                int low = (int)(window.PointsConverter.GetScreenYFast(l, bottomY) + delta);
                if (gown)
                {
                    high = Math.Min(open, high);
                    low = Math.Max(close, low);
                }
                else if (fallen)
                {
                    high = Math.Min(close, high);
                    low = Math.Max(open, low);
                }


                // eventsX starts at the bar's left edge; DrawVA may move it to the column reserved
                // for the stick.
                float barX = (float)(curX + leftBorder);
                float eventsX = barX;
                if (item.volumeAnalysisData != null)
                {
                    // barImbalances stays null when the manager holds nothing for this bar time.
                    imbalanceDataManager.ZeroAndUnfinishedImbalances.TryGetValue(item.Time, out var barImbalances);

                    DrawVA(gr, window, updatedBarWidth, levelHeight, scX, barStickWidth, barX, high, new ClusterChartHistoryItemData(item.volumeAnalysisData, item.Time, CurrentSymbol), barImbalances, eventsData, m, o, item.Time, item.TimeRight, out eventsX);
                }

                // Sticks and candle zones are collected here and drawn after every footprint, so
                // they appear on top. A gown bar is recorded as FallenBar with close as y, a
                // fallen bar as GownBar with open as y, and an equal open and close as WickBar.
                if (!ticksPrice)
                {
                    float barZoneX = barX;
                    if (gown)
                    {
                        volumeAnalysisDrawingHelpers.Add(new VABarDrawingData() { FallenBar = true, barX = eventsX, candleZoneX = barZoneX, y = close, y1 = open, HighY = high, LowY = low });
                    }
                    else if (fallen)
                    {
                        volumeAnalysisDrawingHelpers.Add(new VABarDrawingData() { GownBar = true, barX = eventsX, candleZoneX = barZoneX, y = open, y1 = close, HighY = high, LowY = low });
                    }
                    else if (wick)
                    {
                        volumeAnalysisDrawingHelpers.Add(new VABarDrawingData() { WickBar = true, barX = eventsX, candleZoneX = barZoneX, y = open, y1 = close, HighY = high, LowY = low });
                    }
                }

                curX -= scX;
            }
            // Adds one pixel to body rectangles and shifts candle zone positions by one pixel.
            var tickOffset = 1;
            foreach (var drawingHelper in volumeAnalysisDrawingHelpers)
            {
                // FallenBar entries use the down colour, GownBar entries the up colour, and wick
                // bars the doji colour.
                Color color;
                if (drawingHelper.FallenBar)
                {
                    color = barDownColor;
                }
                else if (drawingHelper.GownBar)
                {
                    color = barUpColor;
                }
                else
                {
                    color = dojiColor;
                }

                if (!candleStickCache.TryGetValue(color, out var res))
                {
                    candleStickCache[color] = res = new ColorResource(color);
                }
                // The stick is drawn only when a visualization is chosen and either auto-hide is
                // off or the bar is wider than the threshold.
                if (BarVisualization != ClusterChartRendererBarVisualization.None)
                {
                    if (!autoHideBars || updatedBarWidth > MIN_BAR_WIDTH_TO_TRANSFORMATION)
                    {
                        float midX = drawingHelper.barX + barStickWidth / 2;
                        // Sticks of 3 pixels or more are filled rectangles, with the body for
                        // OpenClose and Candle and the full range for HighLow. Thinner sticks
                        // become single lines, so a thin Candle shows only its wick.
                        if (barStickWidth >= 3)
                        {
                            if (BarVisualization == ClusterChartRendererBarVisualization.OpenClose || BarVisualization == ClusterChartRendererBarVisualization.Candle)//Draw open-close OHLC bar
                            {
                                // y is the lower screen edge and y1 the upper one, so the height
                                // is positive, plus one pixel.
                                RectangleF rectangle = new RectangleF(drawingHelper.barX, drawingHelper.y1, barStickWidth, drawingHelper.y - drawingHelper.y1 + tickOffset);
                                gr.FillRectangle(res.Brush, rectangle);
                            }
                            else if (BarVisualization == ClusterChartRendererBarVisualization.HighLow)//Draw high-low OHLC bar
                            {
                                RectangleF rectangle = new RectangleF(drawingHelper.barX, drawingHelper.HighY, barStickWidth, drawingHelper.LowY - drawingHelper.HighY);
                                gr.FillRectangle(res.Brush, rectangle);
                            }
                        }
                        else
                        {
                            if (BarVisualization == ClusterChartRendererBarVisualization.OpenClose)
                            {
                                gr.DrawLine(res.Pen, midX, drawingHelper.y, midX, drawingHelper.y1);
                            }
                            else if (BarVisualization == ClusterChartRendererBarVisualization.HighLow)
                            {
                                gr.DrawLine(res.Pen, midX, drawingHelper.HighY, midX, drawingHelper.LowY);
                            }
                        }
                        // Draw high -low line 
                        if (BarVisualization == ClusterChartRendererBarVisualization.Candle)
                        {
                            gr.DrawLine(res.Pen, midX, drawingHelper.HighY, midX, drawingHelper.LowY);
                        }
                    }
                }
                if (candleZoneVisualization != ClusterChartRendererCandleZoneVisualization.None)
                {
                    // The candle zone needs a visualization and either auto-hide off or a bar of
                    // at least the threshold width.
                    if (!autoHideCandleZone || updatedBarWidth >= MIN_BAR_WIDTH_TO_TRANSFORMATION)
                    {
                        // Example: a 40-pixel bar with a 3-pixel stick leaves 33 pixels. By
                        // default the zone starts just after the stick; Right and the
                        // footprint-centred placements start it at the bar's left, and
                        // CenteredOnCluster gives back the stick width.
                        int correctedBarWidth = updatedBarWidth - (int)barStickWidth - 4;
                        float candleZoneX = drawingHelper.candleZoneX + barStickWidth - tickOffset;

                        if (barPlacement == ClusterChartRendererBarPlacement.Right || barPlacement == ClusterChartRendererBarPlacement.CenteredOnFootprint1 || barPlacement == ClusterChartRendererBarPlacement.CenteredOnFootprint2)
                        {
                            candleZoneX = drawingHelper.candleZoneX - tickOffset;
                        }
                        else if (barPlacement == ClusterChartRendererBarPlacement.CenteredOnCluster)
                        {
                            correctedBarWidth += (int)barStickWidth;
                            candleZoneX = drawingHelper.candleZoneX - tickOffset;
                        }

                        // Without any enabled footprint no candle zone is drawn.
                        var footprintCount = _volumeProfileFootprints.Count(t => t.Enable);
                        if (footprintCount != 0)
                        {
                            // For a single-footprint placement the width is shared among enabled
                            // footprints. Example: 33 pixels, two footprints and Footprint2 with
                            // Left placement give a 16-pixel zone starting at barX + 3 - 1 + 16.
                            if (candleZonePlacement != ClusterChartRendererCandleZonePlacement.Full)
                            {
                                correctedBarWidth /= footprintCount;
                                if (footprintCount == 2)
                                {
                                    if (barPlacement == ClusterChartRendererBarPlacement.CenteredOnCluster)
                                    {
                                        correctedBarWidth -= (int)(barStickWidth / 2);
                                        if (candleZonePlacement == ClusterChartRendererCandleZonePlacement.Footprint2)
                                        {
                                            candleZoneX += barStickWidth;
                                        }
                                    }

                                    if (candleZonePlacement == ClusterChartRendererCandleZonePlacement.Footprint2)
                                    {
                                        candleZoneX += correctedBarWidth;
                                    }
                                }
                                else
                                {
                                    // With one footprint centred on the cluster, a stick at the
                                    // left of the zone pushes the zone past it; otherwise the zone
                                    // keeps the bar's left edge. Either way the stick width is
                                    // removed.
                                    if (barPlacement == ClusterChartRendererBarPlacement.CenteredOnCluster)
                                    {
                                        if (drawingHelper.candleZoneX + barStickWidth >= drawingHelper.barX)
                                        {
                                            correctedBarWidth -= (int)barStickWidth;
                                            candleZoneX = drawingHelper.candleZoneX + barStickWidth - tickOffset;
                                        }
                                        else
                                        {
                                            correctedBarWidth -= (int)barStickWidth;
                                            candleZoneX = drawingHelper.candleZoneX - tickOffset;
                                        }
                                    }
                                }
                            }
                            else if (barPlacement == ClusterChartRendererBarPlacement.CenteredOnCluster && footprintCount != 2)
                            {
                                if (drawingHelper.candleZoneX + barStickWidth >= drawingHelper.barX)
                                {
                                    correctedBarWidth -= (int)barStickWidth - 1;
                                    candleZoneX = drawingHelper.candleZoneX + barStickWidth - tickOffset;
                                }
                                else
                                {
                                    correctedBarWidth -= (int)barStickWidth;
                                    candleZoneX = drawingHelper.candleZoneX - tickOffset;
                                }
                            }


                            // Horizontal centre of the zone, where the Candle wicks are drawn.
                            float candleX = candleZoneX + tickOffset + correctedBarWidth / 2;
                            Rectangle rect;
                            // HighLow spans high to low; OpenClose and Candle span the body only.
                            if (candleZoneVisualization == ClusterChartRendererCandleZoneVisualization.HighLow)
                            {
                                rect = new Rectangle((int)candleZoneX, (int)drawingHelper.HighY, correctedBarWidth, (int)(drawingHelper.LowY - drawingHelper.HighY));
                            }
                            else
                            {
                                rect = new Rectangle((int)candleZoneX, (int)drawingHelper.y1, correctedBarWidth, (int)(drawingHelper.y - drawingHelper.y1));
                            }

                            // Zones that are not entirely inside the client area horizontally are
                            // not drawn, and a width of one pixel becomes a line.
                            if (rect.Left > clientRectangle.Left && rect.Right < clientRectangle.Right)
                            {
                                if (rect.Width == 1)
                                {
                                    gr.DrawLine(res.Pen, rect.Left, rect.Top, rect.Left, rect.Bottom);
                                }
                                else
                                {
                                    gr.DrawRectangle(res.Pen, rect);
                                }

                                // Candle draws wicks from the body top to the high and from the
                                // body bottom to the low.
                                if (candleZoneVisualization == ClusterChartRendererCandleZoneVisualization.Candle)
                                {
                                    gr.DrawLine(res.Pen, candleX, drawingHelper.y1, candleX, drawingHelper.HighY);
                                    gr.DrawLine(res.Pen, candleX, drawingHelper.y, candleX, drawingHelper.LowY);
                                }
                            }
                        }
                    }
                }
            }

            // With up, down and doji colours in use the cache fills to three entries during one
            // Draw. It is then released, so the resources are rebuilt on the next Draw.
            if (candleStickCache.Count >= 3)
            {
                foreach (ColorResource stick in candleStickCache.Values)
                {
                    stick.Dispose();
                }
                candleStickCache.Clear();
            }
        }

        /// <summary> Draw VA on graphics </summary>
        private void DrawVA(Graphics gr, ChartWindow window, int barWidth, int levelHeight, int shift, float barStickWidth, float x, int highY, ClusterChartHistoryItemData volumeAnalysisData, CumulativeImbalancesCounts barImbalances, ClusterChartStackedZonesData barEvents, double closePrice, double openPrice, long currentTime, long nextTime, out float eventsX)
        {
            var clientRectangle = window.ClientRectangle;
            eventsX = x;
            // A scaling font is sized from the bar spacing and row height; otherwise the raw font
            // is used.
            Font font = infoBox.UseScalingFont ? infoBox.Font.Get(shift, levelHeight) : infoBox.Font.RawFont;
            var parameters = new List<VolumeProfileParameters>();
            VolumeProfileParameters bar = new VolumeProfileParameters(volumeAnalysisData.VolumeAnalysisData, volumeAnalysisData.UtcTimeTicks);
            parameters.Add(bar);
            List<VolumeProfileFootprint> items = [];
            if (footprint1Default.Enable)
            {
                items.Add(footprint1Default);
            }

            if (footprint2Default.Enable)
            {
                items.Add(footprint2Default);
            }

            // With no enabled footprint nothing is drawn for this bar, not even its info box, and
            // eventsX stays at x.
            if (items.Count == 0)
            {
                return;
            }

            // Example: a 25-pixel bar with a 3-pixel stick gives 25 - 4 - 3 = 18 pixels. Two
            // enabled footprints get 9 pixels each, and bars under 5 pixels get a 1-pixel profile.
            int profileWidth = barWidth >= 5 ? barWidth - 4 - (int)barStickWidth : 1;
            int candleZoneWidth = profileWidth / items.Count;

            VolumeProfileRawParameters middleParam = new VolumeProfileRawParameters();
            switch (barPlacement)
            {
                // Left leaves the stick at x and places the footprints one after another right of
                // it.
                case ClusterChartRendererBarPlacement.Left:
                    {
                        footprint1Default.WidthCentralArea = null;
                        footprint2Default.WidthCentralArea = null;
                        var area = new Rectangle((int)(x + barStickWidth), 0, candleZoneWidth, clientRectangle.Bottom);
                        foreach (var f in items)
                        {
                            f.Rectangle = area;
                            bar.ProfileFootprints.Add(f);
                            area.X += candleZoneWidth;
                        }
                    }
                    break;
                // Right starts the footprints at x, and eventsX ends at the right edge of the last
                // one, so the stick follows the footprints.
                case ClusterChartRendererBarPlacement.Right:
                    {
                        footprint1Default.WidthCentralArea = null;
                        footprint2Default.WidthCentralArea = null;
                        var area = new Rectangle((int)x, 0, candleZoneWidth, clientRectangle.Bottom);
                        foreach (var f in items)
                        {
                            f.Rectangle = area;
                            bar.ProfileFootprints.Add(f);
                            area.X += candleZoneWidth;
                            eventsX = area.X;
                        }
                    }
                    break;
                // Walks both footprints by index. fCount is 2 / 2 - 1 = 0, so the gap for the
                // stick opens right after index 0, whether or not that footprint is enabled.
                // Example: x 100, width 9 and stick 3 put footprint 1 at 100, the stick at 110 and
                // footprint 2 at 113.
                case ClusterChartRendererBarPlacement.CenteredOnCluster:
                    {
                        footprint1Default.WidthCentralArea = null;
                        footprint2Default.WidthCentralArea = null;
                        var area = new Rectangle((int)x, 0, candleZoneWidth, clientRectangle.Bottom);
                        var fCount = _volumeProfileFootprints.Count / 2 - 1;
                        for (int i = 0; i < _volumeProfileFootprints.Count; i++)
                        {
                            var f = _volumeProfileFootprints[i];
                            if (!f.Enable)
                            {
                                if (i == fCount)
                                {
                                    eventsX = area.X + 1;
                                    area.X += (int)barStickWidth + 1;
                                }
                                else if (i <= fCount)
                                {
                                    eventsX = area.X;
                                }
                                continue;
                            }
                            f.Rectangle = area;
                            bar.ProfileFootprints.Add(f);
                            area.X += candleZoneWidth;
                            if (i == fCount)
                            {
                                eventsX = area.X + 1;
                                area.X += (int)barStickWidth + 1;
                            }
                            else if (i <= fCount)
                            {
                                eventsX = area.X;
                            }
                        }
                    }
                    break;
                // One footprint gets a central area as wide as the stick. For CenteredOnFootprint1
                // that is footprint 1 when all of its contents are enabled, otherwise footprint 2.
                // For CenteredOnFootprint2 it is footprint 1 when footprint 2 has some content
                // disabled, otherwise footprint 2.
                case ClusterChartRendererBarPlacement.CenteredOnFootprint1:
                case ClusterChartRendererBarPlacement.CenteredOnFootprint2:
                    {
                        var footprint1Amount = footprint1Default.ContentSettings.Count(t => t.Enabled);
                        var footprint2Amount = footprint2Default.ContentSettings.Count(t => t.Enabled);

                        if (barPlacement == ClusterChartRendererBarPlacement.CenteredOnFootprint1 ? footprint1Default.ContentSettings.All(t => t.Enabled) : !footprint2Default.ContentSettings.All(t => t.Enabled))
                        {
                            SetCentralArea(footprint1Default, footprint2Default);
                        }
                        else
                        {
                            SetCentralArea(footprint2Default, footprint1Default);
                        }

                        // When each footprint has exactly one enabled content, the central areas
                        // are dropped. The stick then sits at the left and each footprint is
                        // narrowed by the stick width.
                        bool full = footprint1Amount == 1;
                        bool full2 = footprint2Amount == 1;

                        Rectangle area;
                        if (full && full2)
                        {
                            area = new Rectangle((int)(x + barStickWidth), 0, candleZoneWidth - (int)barStickWidth, clientRectangle.Bottom);
                            footprint1Default.WidthCentralArea = null;
                            footprint2Default.WidthCentralArea = null;
                        }
                        else
                        {
                            area = new Rectangle((int)x, 0, candleZoneWidth, clientRectangle.Bottom);
                        }
                        foreach (var f in items)
                        {
                            f.Rectangle = area;
                            bar.ProfileFootprints.Add(f);
                            area.X += candleZoneWidth;
                            if (full && full2)
                            {
                                area.X -= (int)barStickWidth;
                            }
                        }
                        break;
                    }
            }

            //Events -- drawn on each candle
            Point eventsOffset = new Point((int)x, highY - levelHeight * 2);
            // Bars without imbalance counts leave lastBarInfo holding the values set by the most
            // recently drawn bar that had them.
            if (barImbalances != null)
            {
                lastBarInfo.ImbalanceBarItem = barImbalances;
                lastBarInfo.OpenPrice = openPrice;
                lastBarInfo.ClosePrice = closePrice;
            }
            var currentTimeBarOffset = 0L;
            // The duration is the bar's right time minus its left time plus one tick, and stays 0
            // when the duration line is off.
            if (drawBarDuration)
            {
                currentTimeBarOffset = nextTime - currentTime + 1;
            }

            DrawInfoBox(gr, lastBarInfo, volumeAnalysisData.VolumeAnalysisData, currentTimeBarOffset, volumeAnalysisData.Symbol, font, clientRectangle, eventsOffset, profileWidth);

            // The renderer receives a one-bar parameter array plus the chart's step, aggregation,
            // tick size, scale and formatting settings.
            VolumeProfileRendererData rendererData = new(parameters.ToArray(), volumeAnalysisData.Symbol, window.ClientRectangle, window.PointsConverter);
            rendererData.CustomStep = chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep;
            rendererData.VolumeAnalysisForcedAggregationLevel = chart.MainCashItemSeries.VolumeAnalysisForcedAggregationLevel;
            rendererData.CustomSymbolTickSize = chart.Model.CurrentSymbolTickSize;
            rendererData.XScale = (int)window.XScale;
            rendererData.FormattedValueProvider = chart.FormattedValueProvider;
            rendererData.Chart = chart;
            rendererData.IncludeEmptyLevels = includeEmptyLevels;
            rendererData.StackedZonesData = barEvents;
            volumeProfileRenderer.DrawVolumeProfile(rendererData, gr);

            // For footprint-centred placements the stick position is read back from the central
            // area info after drawing; a value of 0 falls back to x.
            if (barPlacement == ClusterChartRendererBarPlacement.CenteredOnFootprint1 || barPlacement == ClusterChartRendererBarPlacement.CenteredOnFootprint2)
            {
                eventsX = middleParam.X;
                if (eventsX == 0)
                {
                    eventsX = x;
                }
            }

            // Only the chosen footprint keeps the central width and the shared info object; the
            // other has both cleared.
            void SetCentralArea(VolumeProfileFootprint main, VolumeProfileFootprint other)
            {
                main.WidthCentralArea = barStickWidth;
                other.WidthCentralArea = null;
                main.CentralAreaInfo = middleParam;
                other.CentralAreaInfo = null;
            }
        }

        /// <summary>
        /// levelHeight here is the half-row padding from Draw, so the filled area covers the full
        /// rows of the zone's top and bottom prices. It starts six pixels past one bar width from
        /// the zone's left time and is at least two pixels high.
        /// </summary>
        private void RenderStackedZoneData(Graphics gr, ChartWindow window, ImbalanceZones.ImbalanceZone stacked, Brush brush, double shift, int levelHeight, int bottom)
        {
            int barIndex = (int)window.PointsConverter.GetScreenYFast(stacked.TopPrice, bottom) - levelHeight + 1;
            int bottomY = (int)window.PointsConverter.GetScreenYFast(stacked.BottomPrice, bottom) + levelHeight;
            int regionStart = (int)(window.PointsConverter.GetScreenX(stacked.LeftTime, null) + shift + 6);
            // A start left of the view is moved 50 pixels beyond the left edge, and an open-ended
            // zone runs 50 pixels past the right edge.
            if (window.ClientRectangle.Left > regionStart)
                regionStart = window.ClientRectangle.Left - 50;
            int regionWidth = (stacked.RightTime != long.MaxValue
                ? (int)window.PointsConverter.GetScreenX(stacked.RightTime, null) + 5
                : window.ClientRectangle.Right + 50) - regionStart;
            int height = bottomY - barIndex;
            if (height < 2)
                height = 2;
            // A coloring index of -1 means the zone is not painted.
            if (stacked.ImbalanceColoringIndex == -1)
                return;
            gr.FillRectangle(brush, regionStart, barIndex, regionWidth, height);
        }

        /// <summary>
        /// Stacks text lines upward from offset, one font height each. From the bottom they are bar
        /// duration, low ratio, delta change, cluster delta, volume, high ratio, and the divergence
        /// icon on top.
        /// </summary>
        private void DrawInfoBox(Graphics gr, ClusterChartLastBarInfo barInfo, VolumeAnalysisData volumeAnalysisData, long barDuration, Symbol barSymbol, Font font, Rectangle clientRectangle, Point offset, int width)
        {
            // The box needs imbalance data for the bar and the box enabled, while the duration
            // line alone is enough to continue.
            bool showInfoBox = barInfo?.ImbalanceBarItem != null && barInfo.ImbalanceInfoBox.Enabled;
            if (!showInfoBox && !drawBarDuration)
            {
                return;
            }

            int minWidth = SCROLLABLE_MAXIMUM_BAR_WIDTH_IN_PIXELS;
            bool showLabels = barInfo.ImbalanceInfoBox.ShowLabels;
            // Labels are dropped for widths of 40 pixels or less, leaving bare values.
            if (width <= 40)
            {
                showLabels = false;
            }

            int textHeight = font.Height;
            Rectangle textRect = new Rectangle(offset.X, offset.Y, width, textHeight);
            // If the first line's rectangle is not fully inside the client area, nothing is drawn
            // for this bar.
            if (!clientRectangle.Contains(textRect))
            {
                return;
            }

            int y = textRect.Y;
            // Widths from 6 to 9 pixels show only the divergence icon and report one tick of extra
            // height. Widths of 5 or less show nothing, and 10 or more show the full box with
            // three ticks.
            if (width < minWidth && width > 5)
            {
                DrawDeltaDivergence(gr, barInfo, y, textHeight);
                imbalancesScreenHeight = chart.Model.CurrentSymbolTickSize;
                return;
            }

            if (width < minWidth)
            {
                return;
            }

            imbalancesScreenHeight = chart.Model.CurrentSymbolTickSize * 3;
            var imbalances = barInfo.ImbalanceBarItem;
            var box = barInfo.ImbalanceInfoBox;
            if (drawBarDuration)
            {
                y -= textHeight;
                var duration = new TimeSpan(barDuration);
                string text = !showBarDurationLabel
                    ? duration.ToString(DURATION_FORMAT)
                    : BAR_DURATION_LABEL + duration.ToString(DURATION_FORMAT);
                textRect.Y = y;
                gr.DrawString(text, font, durationTextBrush, textRect, imbalancesStringFormat);
            }

            if (!showInfoBox)
            {
                return;
            }

            // A low ratio of zero is not shown.
            if (box.ShowHighLowRatio && imbalances.RatioLow != 0)
            {
                y -= textHeight;
                string text = !showLabels ? $"{imbalances.RatioLow}" : $"{LOW_RATIO_LABEL}{imbalances.RatioLow}";
                textRect.Y = y;
                gr.DrawString(text, font, box.ClusterHLRatioBrush, textRect, imbalancesStringFormat);
            }

            if (box.ShowDeltaChange)
            {
                y -= textHeight;
                // Without labels a null formatted value prints as empty text; with labels only the
                // label appears.
                string value = VolumeProfileUtils.FormatValue(imbalances.DeltaChange, VolumeAnalysisField.Delta, barSymbol, null);
                string text = !showLabels ? value ?? string.Empty : DELTA_CHANGE_LABEL + value;
                textRect.Y = y;
                Brush brush = box.ClusterDefaultBrush;
                // Positive and negative changes get their own brushes, and zero keeps the default
                // brush.
                if (imbalances.DeltaChange > 0)
                {
                    brush = box.ClusterDeltaСhangePositiveBrush;
                }
                else if (imbalances.DeltaChange < 0)
                {
                    brush = box.ClusterDeltaСhangeNegativeBrush;
                }
                gr.DrawString(text, font, brush, textRect, imbalancesStringFormat);
            }

            if (box.ShowClusterDelta)
            {
                y -= textHeight;
                // Uses the bar's total delta, not the imbalance counts.
                string value = VolumeProfileUtils.FormatValue(volumeAnalysisData.Total.Delta, VolumeAnalysisField.Delta, barSymbol, null);
                string text = !showLabels ? value ?? string.Empty : DELTA_LABEL + value;
                textRect.Y = y;
                Brush brush = box.ClusterDefaultBrush;
                if (volumeAnalysisData.Total.Delta > 0)
                {
                    brush = box.ClusterDeltaPositiveBrush;
                }
                else if (volumeAnalysisData.Total.Delta < 0)
                {
                    brush = box.ClusterDeltaNegativeBrush;
                }
                gr.DrawString(text, font, brush, textRect, imbalancesStringFormat);
            }

            if (box.ShowClusterVolume)
            {
                string value = VolumeProfileUtils.FormatValue(volumeAnalysisData.Total.Volume, VolumeAnalysisField.Volume, barSymbol, null);
                string text = !showLabels ? value ?? string.Empty : VOLUME_LABEL + value;
                y -= textHeight;
                textRect.Y = y;
                gr.DrawString(text, font, box.ClusterVolumeBrush, textRect, imbalancesStringFormat);
            }

            // A high ratio of zero is not shown.
            if (box.ShowHighLowRatio && imbalances.RatioHigh != 0)
            {
                y -= textHeight;
                string text = !showLabels ? $"{imbalances.RatioHigh}" : $"{HIGH_RATIO_LABEL}{imbalances.RatioHigh}";
                textRect.Y = y;
                gr.DrawString(text, font, box.ClusterHLRatioBrush, textRect, imbalancesStringFormat);
            }

            DrawDeltaDivergence(gr, barInfo, y, textHeight);

            // Shows a positive icon when the bar's total delta is negative while the price rose
            // from open to close, and a negative icon when the delta is positive while the price
            // fell. With the HighLowTrends filter this happens only once a high or low trend count
            // reaches the configured number of bars. The icon sits one line above textY.
            void DrawDeltaDivergence(Graphics graphics, ClusterChartLastBarInfo info, float textY, int height)
            {
                if (width <= 5 || !info.ImbalanceInfoBox.ShowDeltaDivergence)
                {
                    return;
                }

                if (!info.OpenPrice.HasValue || !info.ClosePrice.HasValue)
                {
                    return;
                }

                if ((info.ImbalanceInfoBox.DeltaDivergenceFilter == HighLowDeltaFilter.None) || (info.ImbalanceInfoBox.DeltaDivergenceFilter == HighLowDeltaFilter.HighLowTrends && (info.ImbalanceBarItem.HighTrendCount >= info.ImbalanceInfoBox.HighLowDeltaDivergenceBarsCount || info.ImbalanceBarItem.LowTrendCount >= info.ImbalanceInfoBox.HighLowDeltaDivergenceBarsCount)))
                {
                    if (volumeAnalysisData.Total.Delta < 0 && info.OpenPrice < info.ClosePrice)
                    {
                        graphics.DrawString(DIVERGENCE_POSITIVE_ICON, Resources.Fonts.IconsFont10, info.ImbalanceInfoBox.ClusterDeltaDivergencePositiveBrush, offset.X + width / 2, textY -= height, imbalancesStringFormat);
                        return;
                    }

                    if (volumeAnalysisData.Total.Delta > 0 && info.OpenPrice > info.ClosePrice)
                    {
                        graphics.DrawString(DIVERGENCE_NEGATIVE_ICON, Resources.Fonts.IconsFont10, info.ImbalanceInfoBox.ClusterDeltaDivergenceNegativeBrush, offset.X + width / 2, textY -= height, imbalancesStringFormat);
                    }
                }
            }
        }
        #endregion

        #region Update

        /// <summary> Update information about history item </summary>
        internal void UpdateChartData()
        {
            // Rebinds to the chart's current history, which also resubscribes the history event
            // handlers. It then passes history, sessions and time zone to the event handler,
            // falling back to the selected time zone, and rebuilds alert thresholds and extension
            // lines. Errors are logged rather than thrown.
            try
            {
                if (chart == null)
                {
                    return;
                }

                HistoricalData = chart.MainCashItemSeries?.CashItem?.historicalData;
                if (eventHandler != null)
                {
                    eventHandler.HistoricalData = chart.MainCashItemSeries?.CashItem?.historicalData;
                    eventHandler.SessionContainer = chart.Model?.SessionsContainer;
                    eventHandler.TimeZone = chart.Model?.CurrentTimeZone ?? Core.Instance.TimeUtils.SelectedTimeZone;
                }

                UpdateOnAlertThresholds();
                UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Subscribes to new bars and to volume analysis updates of the current series.
        /// </summary>
        private void AddHandlers()
        {
            if (HistoricalData != null)
            {
                HistoricalData.NewHistoryItem += HistoricalData_NewHistoryItem;
                HistoricalData.HistoryItemVolumeAnalysisUpdated += HistoricalData_HistoryItemVolumeAnalysisUpdated;
            }
        }

        private void RemoveHandlers()
        {
            if (HistoricalData != null)
            {
                HistoricalData.NewHistoryItem -= HistoricalData_NewHistoryItem;
                HistoricalData.HistoryItemVolumeAnalysisUpdated -= HistoricalData_HistoryItemVolumeAnalysisUpdated;
            }
        }

        /// <summary>
        /// Volume analysis changes schedule a last-bar update and an alert check for the throttle,
        /// but start the extension line update immediately.
        /// </summary>
        private void HistoricalData_HistoryItemVolumeAnalysisUpdated()
        {
            needUpdateBar = true;
            needUpdateSourcesData = true;
            UpdateExtensionLines(ClusterChartDataSourceUpdateReason.VolumeAnalysisUpdated);
        }

        /// <summary>
        /// A new bar starts a fresh alert round, so every price can fire again, and extends the
        /// extension lines.
        /// </summary>
        private void HistoricalData_NewHistoryItem(object sender, HistoryEventArgs e)
        {
            alertTimesForPriceLevel.Clear();
            UpdateExtensionLines(ClusterChartDataSourceUpdateReason.ItemCreated);
        }

        /// <summary>
        /// Allows UpdateRequestedComponentsAsync to run history updates and alert checks.
        /// </summary>
        internal void OnHistoryLoaded()
        {
            historyLoaded = true;
        }

        /// <summary>
        /// Resets the imbalance data only if a history had finished loading. It then blocks
        /// incremental work until OnHistoryLoaded and queues a full recalculation and an extension
        /// line rebuild.
        /// </summary>
        internal void OnHistoryReloading()
        {
            if (historyLoaded)
            {
                imbalanceDataManager?.Reset();
            }
            historyLoaded = false;
            needUpdateHistory = true;
            extensionLinesUpdateRequired = true;
        }

        internal void ResetImbalances()
        {
            imbalanceDataManager?.Reset();
        }
        #endregion Update

        #region Data sources and alerts

        /// <summary> Update data sources list </summary>
        private void UpdateVolumeAnalysisDataSources()
        {
            // Collects the distinct fields of all enabled contents, including the general content,
            // of the enabled footprints. For example, footprint 1 with Volume and Delta and
            // footprint 2 disabled yields Volume and Delta. The event handler then supplies data
            // for exactly those fields.
            if (eventHandler == null || _volumeProfileFootprints == null || _volumeProfileFootprints.Count == 0)
            {
                return;
            }

            var usedSources = _volumeProfileFootprints.Where(x => x.Enable).SelectMany(f => (f.ContentSettings ?? new List<VolumeProfileContentSettings>()).Append(f.GeneralContentSettings).OfType<VolumeProfileContentSettings>().Where(t => t.Enabled)).Select(t => t.Field).Distinct();
            eventHandler.DataSources = usedSources.ToArray();
        }

        /// <summary>
        /// Returns null while the info box is off or a full recalculation is pending or running;
        /// otherwise it returns the height last recorded by DrawInfoBox.
        /// </summary>
        public double? GetAdditionalScreenHeight()
        {
            if (!infoBox.Enabled || needUpdateHistory || dataSourcesUpdating)
            {
                return null;
            }

            return imbalancesScreenHeight;
        }

        /// <summary>
        /// Checks only the newest bar. For every field with thresholds, every price level and every
        /// alert, the alert fires once per price per bar, inside the alert's sessions if it has
        /// any.
        /// </summary>
        private void CheckAlerts()
        {
            if (HistoricalData == null || HistoricalData.Count == 0)
            {
                return;
            }

            IHistoryItem lastItem = HistoricalData[0, SeekOriginHistory.End];
            foreach (var threshold in onAlertThresholds)
            {
                if (lastItem.VolumeAnalysisData == null)
                {
                    continue;
                }

                bool isSigned = VolumeProfileUtils.GetValueKind(threshold.Key) == VolumeAnalysisValueKind.Signed;
                foreach (var level in lastItem.VolumeAnalysisData.PriceLevels)
                {
                    double value = level.Value.GetValue(threshold.Key);
                    foreach (var alert in threshold.Value)
                    {
                        if (!alertTimesForPriceLevel.TryGetValue(alert, out var alertedPrices))
                        {
                            alertTimesForPriceLevel[alert] = alertedPrices = new HashSet<double>();
                        }

                        // A non-negative threshold fires when the value is at least the threshold;
                        // a negative threshold fires when the value is at most the threshold.
                        // Example: 620 against 500 fires, -350 against -300 fires, and -600
                        // against 500 does not.
                        bool triggered = false;
                        if (value >= 0 && alert.Value >= 0)
                        {
                            triggered = value >= alert.Value;
                        }
                        else if (alert.Value < 0)
                        {
                            triggered = value <= alert.Value;
                        }

                        if (alertedPrices.Contains(level.Key) || !triggered)
                        {
                            continue;
                        }

                        if (alert.SessionsContainer != null && !alert.SessionsContainer.ContainsDate(lastItem.TicksLeft))
                        {
                            continue;
                        }

                        alertedPrices.Add(level.Key);
                        // Signed fields report above or below by the value's sign; unsigned fields
                        // always report above.
                        string direction = isSigned
                            ? (value >= 0 ? ALERT_ABOVE : ALERT_BELOW)
                            : ALERT_ABOVE;
                        string message = $"{ALERT_PREFIX}{VolumeProfileUtils.GetLocalized(threshold.Key, default)}{ALERT_SEPARATOR}{direction}{ALERT_SEPARATOR}{alert.Value}{ALERT_PRICE_PREFIX}{CurrentSymbol.FormatPrice(level.Key)}";
                        Core.Instance.Alert(message, CurrentSymbol.Name, CurrentSymbol.Connection?.Name, null, ALERT_SOURCE);
                        // A relative sound path is resolved inside the application's sounds
                        // folder.
                        Application.Instance.SendCommand(new ApplicationCommandPlaySound()
                        {
                            SoundPath = Path.IsPathRooted(alert.CustomAlertSoundPath) ? alert.CustomAlertSoundPath : Path.Combine(FilesHelper.SoundsFolder, alert.CustomAlertSoundPath)
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the map from scratch from the general content and the contents of every
        /// footprint, whether or not the footprint itself is enabled. An enabled content with no
        /// enabled alerts still gets an empty set for its field.
        /// </summary>
        private void UpdateOnAlertThresholds()
        {
            onAlertThresholds.Clear();
            foreach (VolumeProfileFootprint footprint in _volumeProfileFootprints)
            {
                if (footprint.GeneralContentSettings.Enabled)
                {
                    if (!onAlertThresholds.TryGetValue(footprint.GeneralContentSettings.Field, out var generalAlerts))
                    {
                        onAlertThresholds[footprint.GeneralContentSettings.Field] = generalAlerts = new HashSet<VolumeProfileAlertSettings>();
                    }

                    foreach (var alert in footprint.GeneralContentSettings.GetAlerts().Where(t => t.EnabledAlert))
                    {
                        if (!generalAlerts.Contains(alert))
                        {
                            generalAlerts.Add(alert);
                        }
                    }
                }

                foreach (VolumeProfileContentSettings content in footprint.ContentSettings)
                {
                    if (!content.Enabled)
                    {
                        continue;
                    }

                    if (!onAlertThresholds.TryGetValue(content.Field, out var alerts))
                    {
                        onAlertThresholds[content.Field] = alerts = new HashSet<VolumeProfileAlertSettings>();
                    }

                    foreach (var alert in content.GetAlerts().Where(t => t.EnabledAlert))
                    {
                        if (!alerts.Contains(alert))
                        {
                            alerts.Add(alert);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each call starts a separate background update with the series current at that moment and
        /// the given reason.
        /// </summary>
        private void UpdateExtensionLines(ClusterChartDataSourceUpdateReason reason)
        {
            extensionLinesUpdateRequired = false;
            Task.Factory.StartNew(() => extensionsLinesManager.Update(HistoricalData, reason));
        }

        /// <summary>
        /// Thread-pool entry point for the full recalculation started by
        /// UpdateRequestedComponentsAsync.
        /// </summary>
        private void HistoryUpdateEventHandlerAsync()
        {
            UpdateDataSourcesAsync();
        }

        /// <summary>
        /// Negative delta values are measured against the minimum for their time, and every other
        /// value against the maximum, giving the colouring a reference of matching sign.
        /// </summary>
        private double GetDataSourceValueCorrectedForSign(VolumeAnalysisField dataSource, double value, long time)
        {
            if (dataSource == VolumeAnalysisField.Delta && value < 0)
            {
                return eventHandler.GetMinValue(dataSource, time);
            }

            return eventHandler.GetMaxValue(dataSource, time);
        }

        /// <summary>
        /// Without a colouring manager both colours stay empty. Otherwise the level value,
        /// background colour and text colour are computed relative to the sign-corrected extreme.
        /// In the level-value mode the background is then lightened according to the level.
        /// </summary>
        private TextBackColorFore GetCustomColoringValue(CumulativeManagerData data)
        {
            TextBackColorFore res = new TextBackColorFore(Color.Empty, Color.Empty);
            if (data.CustomColoringManager != null)
            {
                double max = GetDataSourceValueCorrectedForSign(data.Source, data.CurrentValue, data.Time);
                double customColoringValue = data.CustomColoringManager.GetCustomColoringLevel(data.Time, data.CurrentValue, max, 0);
                res.BackColor = data.CustomColoringManager.GetLevelColor(data.Time, data.CurrentValue, max, 0);
                res.TextColor = data.CustomColoringManager.GetTextColor(data.Time, data.CurrentValue, max, 0).Color;
                if (data.CustomColoringManager.ColoringModeType == VolumeProfileAnalysisCustomLevelColoringMode.CustomLevelColoringMode.SelectedColorChangeByLevelValue)
                {
                    res.BackColor = ChartUtils.GetLighterColor(customColoringValue, max, data.CurrentValue, res.BackColor, 51);
                }
            }
            return res;
        }
        #endregion

        #region Themes
        /// <summary>
        /// Refreshes the filter settings, resets the bar duration colour to the theme's warning
        /// colour, and updates both footprints.
        /// </summary>
        public void OnThemeChanged()
        {
            settings?.OnThemeChanged();
            BarDurationColor = Application.Instance.Themes.SelectedTheme.WarningColor;
            foreach (var item in _volumeProfileFootprints)
            {
                item.OnThemeChanged();
            }
        }
        #endregion Themes


        #region Settings

        /// <summary>
        /// Builds the settings tree in display order; the setter reads the same keys back. The keys
        /// do not describe what they store: DRAW_ONLY_IMBALANCE holds includeEmptyLevels,
        /// BarMarginRelativeToFootprint holds autoHideBars, CandleZoneOnlyImbalance holds
        /// autoHideCandleZone, NotifySignal holds drawBarDuration, NotifyDeltaPosColor holds the
        /// duration colour, and ExtendLevels holds showBarDurationLabel.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                // This local list hides the settings field, which is why the filter settings are
                // reached through this.settings further down.
                var settings = new List<SettingItem>();

                int index = 0;
                var visualizationSeparator = new SettingItemSeparatorGroup(string.Empty, index);

                settings.Add(new SettingItemBoolean(ClusterChartFilterSettings.VA_AVAILABLE_IN_VFC, chart.cashItemSeriesSettings.AllowVolumeAnalysisForcedAggregationLevel) { Text = loc._(ChartObjectSettingsLocalizationKeys.Use_visualization_as_cash_item), SeparatorGroup = visualizationSeparator });
                settings.Add(new SettingItemBoolean(PLOT_OUT_BARS, plotOutBarsEnabled) { Text = loc._(ChartObjectSettingsLocalizationKeys.Init_Renderer), SeparatorGroup = visualizationSeparator });
                settings.Add(new SettingItemBoolean(DRAW_ONLY_IMBALANCE, includeEmptyLevels) { Text = loc._(ChartObjectSettingsLocalizationKeys.Scale), SeparatorGroup = visualizationSeparator });

                var visualisation = new List<SelectItem>
                {
                    new SelectItem(loc._(ClusterChartRendererBarVisualization.None.GetDescription()), (int)ClusterChartRendererBarVisualization.None),
                    new SelectItem(loc._(ClusterChartRendererBarVisualization.OpenClose.GetDescription()), (int)ClusterChartRendererBarVisualization.OpenClose),
                    new SelectItem(loc._(ClusterChartRendererBarVisualization.HighLow.GetDescription()), (int)ClusterChartRendererBarVisualization.HighLow),
                    new SelectItem(loc._(ClusterChartRendererBarVisualization.Candle.GetDescription()), (int)ClusterChartRendererBarVisualization.Candle),
                };
                settings.Add(new SettingItemSelectorLocalized(BAR_VISUALIZATION, new SelectItem(PropertyConstants.Value, (int)BarVisualization), visualisation) { Text = loc._(ChartObjectSettingsLocalizationKeys.Draw_open_close_value), SeparatorGroup = visualizationSeparator });

                // Bar size, width and placement items are visible only while a stick visualization
                // other than None is selected.
                var relationWithVoluemAnalysis = new SettingItemRelationVisibility(BAR_VISUALIZATION, visualisation.GetItemByValue((int)ClusterChartRendererBarVisualization.OpenClose), visualisation.GetItemByValue((int)ClusterChartRendererBarVisualization.HighLow), visualisation.GetItemByValue((int)ClusterChartRendererBarVisualization.Candle));

                var barSize = new List<SelectItem>
                {
                    new SelectItem(loc._(ClusterChartRendererBarSizeMode.Percentage.GetDescription()), (int)ClusterChartRendererBarSizeMode.Percentage),
                    new SelectItem(loc._(ClusterChartRendererBarSizeMode.Fixed.GetDescription()), (int)ClusterChartRendererBarSizeMode.Fixed),
                };
                settings.Add(new SettingItemSelectorLocalized(BAR_SIZE_MODE, new SelectItem(PropertyConstants.Value, (int)BarSizeMode), barSize) { Text = loc._(ChartObjectSettingsLocalizationKeys.Style_of_drawing), SeparatorGroup = visualizationSeparator, Relation = relationWithVoluemAnalysis });
                settings.Add(new SettingItemInteger(BAR_WIDTH_PERCENT, BarWidthPercent) { Text = loc._(ChartObjectSettingsLocalizationKeys.Width_Proportion), Minimum = SCROLLABLE_MINIMUM, Maximum = 100, Increment = SCROLLABLE_INCREMENT, Relation = new SettingItemMultipleRelation(relationWithVoluemAnalysis, new SettingItemRelationVisibility(BAR_SIZE_MODE, barSize.GetItemByValue((int)ClusterChartRendererBarSizeMode.Percentage))), SeparatorGroup = visualizationSeparator });
                settings.Add(new SettingItemInteger(BAR_WIDTH_PIXELS, BarWidthPixels) { Text = loc._(ChartObjectSettingsLocalizationKeys.Width_of_Candles), Minimum = SCROLLABLE_MINIMUM_BAR_WIDTH_IN_ITEMS, Maximum = SCROLLABLE_MAXIMUM_BAR_WIDTH_IN_PIXELS, Increment = SCROLLABLE_MINIMUM_BAR_WIDTH_IN_ITEMS, Relation = new SettingItemMultipleRelation(relationWithVoluemAnalysis, new SettingItemRelationVisibility(BAR_SIZE_MODE, barSize.GetItemByValue((int)ClusterChartRendererBarSizeMode.Fixed))), SeparatorGroup = visualizationSeparator });
                settings.Add(new SettingItemSelectorLocalized(BarPlacement, new SelectItem(PropertyConstants.Value, (int)barPlacement), new List<SelectItem>()
                {
                    new SelectItem(ClusterChartRendererBarPlacement.Left.GetDescription(), (int)ClusterChartRendererBarPlacement.Left),
                    new SelectItem(ClusterChartRendererBarPlacement.CenteredOnCluster.GetDescription(), (int)ClusterChartRendererBarPlacement.CenteredOnCluster),
                    new SelectItem(ClusterChartRendererBarPlacement.Right.GetDescription(), (int)ClusterChartRendererBarPlacement.Right),
                    new SelectItem(ClusterChartRendererBarPlacement.CenteredOnFootprint1.GetDescription(), (int)ClusterChartRendererBarPlacement.CenteredOnFootprint1),
                    new SelectItem(ClusterChartRendererBarPlacement.CenteredOnFootprint2.GetDescription(), (int)ClusterChartRendererBarPlacement.CenteredOnFootprint2)
                }) { Text = loc._(ChartObjectSettingsLocalizationKeys.Bar_placement), SeparatorGroup = visualizationSeparator, Relation = relationWithVoluemAnalysis });
                // Visible only when full drawing is gated by width and a stick visualization is
                // chosen, since auto-hide matters only then.
                settings.Add(new SettingItemBoolean(BarMarginRelativeToFootprint, autoHideBars)
                {
                    Text = loc._(ChartObjectSettingsLocalizationKeys.Margin_before_footprint),
                    Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>()
                    {
                        [PLOT_OUT_BARS] = new List<object>() { false },
                        [BAR_VISUALIZATION] = new List<object>() { visualisation.GetItemByValue((int)ClusterChartRendererBarVisualization.OpenClose), visualisation.GetItemByValue((int)ClusterChartRendererBarVisualization.HighLow), visualisation.GetItemByValue((int)ClusterChartRendererBarVisualization.Candle) }
                    }) { MultipleRelationCondition = MultipleRelationCondition.And },
                    SeparatorGroup = visualizationSeparator
                });
                var candleZoneVariants = new List<SelectItem>
                {
                    new SelectItem(loc._(ClusterChartRendererCandleZoneVisualization.None.GetDescription()), (int)ClusterChartRendererCandleZoneVisualization.None),
                    new SelectItem(loc._(ClusterChartRendererCandleZoneVisualization.Candle.GetDescription()), (int)ClusterChartRendererCandleZoneVisualization.Candle),
                    new SelectItem(loc._(ClusterChartRendererCandleZoneVisualization.OpenClose.GetDescription()), (int)ClusterChartRendererCandleZoneVisualization.OpenClose),
                    new SelectItem(loc._(ClusterChartRendererCandleZoneVisualization.HighLow.GetDescription()), (int)ClusterChartRendererCandleZoneVisualization.HighLow)
                };

                settings.Add(new SettingItemSelectorLocalized(CandleZoneVisualization, new SelectItem(PropertyConstants.Value, (int)candleZoneVisualization), candleZoneVariants) { Text = loc._(ChartObjectSettingsLocalizationKeys.Candle_zone_visualization), SeparatorGroup = visualizationSeparator });

                var candleZonePlacementChoseVariants = new List<SelectItem>()
                {
                    new SelectItem(loc._(ClusterChartRendererCandleZonePlacement.Full.GetDescription()), (int)ClusterChartRendererCandleZonePlacement.Full),
                    new SelectItem(loc._(ClusterChartRendererCandleZonePlacement.Footprint1.GetDescription()), (int)ClusterChartRendererCandleZonePlacement.Footprint1),
					new SelectItem(loc._(ClusterChartRendererCandleZonePlacement.Footprint2.GetDescription()), (int)ClusterChartRendererCandleZonePlacement.Footprint2)
                };

                // Matches the candle zone selector by the raw integer values 1, 2 and 3, unlike
                // the SelectItem matching used for the bar relations.
                var onlyCandleZoneOptions = new SettingItemRelationVisibility(CandleZoneVisualization, 1, 2, 3);
                settings.Add(new SettingItemSelectorLocalized(CandleZonePlacement, new SelectItem(PropertyConstants.Value, (int)candleZonePlacement), candleZonePlacementChoseVariants) { Text = loc._(ChartObjectSettingsLocalizationKeys.Candle_zone_width), Relation = onlyCandleZoneOptions, SeparatorGroup = visualizationSeparator });

                settings.Add(new SettingItemBoolean(CandleZoneOnlyImbalance, autoHideCandleZone)
                {
                    Text = loc._(ChartObjectSettingsLocalizationKeys.Auto_width),
                    Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>()
                    {
                        [PLOT_OUT_BARS] = new List<object>() { false },
                        [CandleZoneVisualization] = new List<object>() { 1, 2, 3 }
                    }) { MultipleRelationCondition = MultipleRelationCondition.And },
                    SeparatorGroup = visualizationSeparator
                });
                settings.Add(new SettingItemInteger(BAR_MARGIN, BarMargin) { Text = loc._(ChartObjectSettingsLocalizationKeys.Space_between_columns), Minimum = 0, Maximum = SCROLLABLE_CANDLE_CHART_BAR_MARGIN_MAXIMUM, Increment = SCROLLABLE_MINIMUM_BAR_WIDTH_IN_ITEMS, SeparatorGroup = visualizationSeparator });
                settings.Add(new SettingItemBoolean(UseScalingFont, UseScalingFontForContents) { Text = loc._(ChartObjectSettingsLocalizationKeys.Use_Scaling_Factor), SeparatorGroup = visualizationSeparator });
                // Each new separator group takes the next index, which orders the groups after the
                // visualization block.
                settings.AddRange(eventHandler.GetSettings(null, new SettingItemSeparatorGroup(string.Empty, ++index)));

                // The group names are built from keys and footprint numbers, and the setter must
                // build identical strings to find these groups again.
                var visual1Settings = new SettingItemGroup($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {1}{ChartObjectSettingsLocalizationKeys.of_footprint}", footprint1Content1.Settings);
                var visual2Settings = new SettingItemGroup($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {1}{ChartObjectSettingsLocalizationKeys.of_second_footprint}", footprint2Content1.Settings);
                var visualSettingsCommon1 = new SettingItemGroup($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {1}{ChartObjectSettingsLocalizationKeys.for_TPO_Ratio}", footprint1Default.GeneralContentSettings.Settings);
                settings.Add(visual1Settings);
                settings.Add(visual2Settings);
                settings.Add(visualSettingsCommon1);


                var visual12Settings = new SettingItemGroup($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {2}{ChartObjectSettingsLocalizationKeys.of_footprint}", footprint3Content1.Settings);
                var visual22Settings = new SettingItemGroup($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {2}{ChartObjectSettingsLocalizationKeys.of_second_footprint}", footprint4Content1.Settings);
                var visualSettingsCommon12 = new SettingItemGroup($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {2}{ChartObjectSettingsLocalizationKeys.for_TPO_Ratio}", footprint2Default.GeneralContentSettings.Settings);
                settings.Add(visual12Settings);
                settings.Add(visual22Settings);
                settings.Add(visualSettingsCommon12);
                // The items in this group are enabled by the NotifySignal checkbox.
                var offset = new SettingItemSeparatorGroup(loc._(ChartObjectSettingsLocalizationKeys.Show_Stacked_imbalance_Zero_Unfinished_levels), ++index) { ItemsEnabilitySettingName = NotifySignal };
                settings.Add(new SettingItemBoolean(NotifySignal, drawBarDuration) { Text = loc._(ChartObjectSettingsLocalizationKeys.Draw_last_bar_time_at_crosshair), SeparatorGroup = offset });
                settings.Add(new SettingItemColor(NotifyDeltaPosColor, BarDurationColor) { Text = loc._(ChartObjectSettingsLocalizationKeys.Last_bar_time_color), SeparatorGroup = offset });
                settings.Add(new SettingItemBoolean(ExtendLevels, showBarDurationLabel) { Text = loc._(ChartObjectSettingsLocalizationKeys.Force_the_use_of_maximum_data_depth), SeparatorGroup = offset });

                var imbalanceInformation = infoBox.Settings;

                // Info box items are moved into their own group before being appended.
                var imbalanceInformationSeparator = new SettingItemSeparatorGroup(loc._(ChartObjectSettingsLocalizationKeys.Imbalance_text_labels), ++index) { ItemsEnabilitySettingName = ClusterChartInfoBox.IsActiveEnabled };
                foreach (var item in imbalanceInformation)
                {
                    item.SeparatorGroup = imbalanceInformationSeparator;
                }
                settings.AddRange(imbalanceInformation);

                // The filter settings' items are grouped under the label positions separator.
                var imbalanceLabelPosition = this.settings.Settings;
                var imbalanceLabelPositionSeparator = new SettingItemSeparatorGroup(loc._(ChartObjectSettingsLocalizationKeys.Labels_positions), ++index) { ItemsEnabilitySettingName = FootprintImbalanceLabelPositions.ENABLE_SETTINGS_ITEM_NAME };
                foreach (var item in imbalanceLabelPosition)
                {
                    item.SeparatorGroup = imbalanceLabelPositionSeparator;
                }
                settings.AddRange(imbalanceLabelPosition);

                return settings;
            }
            set
            {
                // Keys missing from the incoming list leave the current values untouched. Present
                // values are cast directly to the expected type, and the width and margin
                // properties clamp them.
                var dict = new SettingsHolder(value);
                bool updateDataSources = false;
                bool updateOnAlerts = false;
                bool update = false;

                if (dict.TryGetValue(PLOT_OUT_BARS, out var setting))
                {
                    plotOutBarsEnabled = (bool)setting.Value;
                }

                if (dict.TryGetValue(DRAW_ONLY_IMBALANCE, out setting))
                {
                    includeEmptyLevels = (bool)setting.Value;
                }

                if (dict.TryGetValue(BAR_VISUALIZATION, out setting) && setting?.Value is SelectItem item && item != null)
                {
					BarVisualization = (ClusterChartRendererBarVisualization)item.Value;
                }

                if (dict.TryGetValue(BAR_SIZE_MODE, out setting) && setting?.Value is SelectItem item1 && item1 != null)
                {
                    BarSizeMode = (ClusterChartRendererBarSizeMode)item1.Value;
                }

                if (dict.TryGetValue(BAR_WIDTH_PIXELS, out setting))
                {
                    BarWidthPixels = (int)setting.Value;
                }

                if (dict.TryGetValue(BAR_WIDTH_PERCENT, out setting))
                {
                    BarWidthPercent = (int)setting.Value;
                }

                if (dict.TryGetValue(BarPlacement, out setting) && setting?.Value is SelectItem item2 && item2 != null)
                {
					barPlacement = (ClusterChartRendererBarPlacement)item2.Value;
                }

                if (dict.TryGetValue(BarMarginRelativeToFootprint, out setting))
                {
					autoHideBars = (bool)setting.Value;
                }

                if (dict.TryGetValue(CandleZoneVisualization, out setting) && setting?.Value is SelectItem item3 && item3 != null)
                {
					candleZoneVisualization = (ClusterChartRendererCandleZoneVisualization)item3.Value;
                }

                if (dict.TryGetValue(CandleZonePlacement, out setting) && setting?.Value is SelectItem item4 && item4 != null)
                {
					candleZonePlacement = (ClusterChartRendererCandleZonePlacement)item4.Value;
                }

                if (dict.TryGetValue(CandleZoneOnlyImbalance, out setting))
                {
					autoHideCandleZone = (bool)setting.Value;
                }

                if (dict.TryGetValue(BAR_MARGIN, out setting))
                {
                    BarMargin = (int)setting.Value;
                }

                if (dict.TryGetValue(UseScalingFont, out setting))
                {
                    UseScalingFontForContents = (bool)setting.Value;
                }

                bool refreshContents = false;

                // Each content group applies its own items and only raises the shared flags. The
                // refreshes they request run once, after all six groups are applied.
                if (dict.TryGetValue($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {1}{ChartObjectSettingsLocalizationKeys.of_footprint}", out setting) && setting is SettingItemGroup v1)
                {
                    footprint1Content1.ApplySettings((IList<SettingItem>)v1.Value, ref updateDataSources, ref updateOnAlerts, ref update);
                    refreshContents = true;
                }

                if (dict.TryGetValue($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {1}{ChartObjectSettingsLocalizationKeys.of_second_footprint}", out setting) && setting is SettingItemGroup v3)
                {
                    footprint2Content1.ApplySettings((IList<SettingItem>)v3.Value, ref updateDataSources, ref updateOnAlerts, ref update);
                    refreshContents = true;
                }

                if (dict.TryGetValue($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {1}{ChartObjectSettingsLocalizationKeys.for_TPO_Ratio}", out setting) && setting is SettingItemGroup v5)
                {
                    footprint1Default.GeneralContentSettings.ApplySettings((IList<SettingItem>)v5.Value, ref updateDataSources, ref updateOnAlerts, ref update);
                    refreshContents = true;
                }

                if (dict.TryGetValue($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {2}{ChartObjectSettingsLocalizationKeys.of_footprint}", out setting) && setting is SettingItemGroup v2)
                {
                    footprint3Content1.ApplySettings((IList<SettingItem>)v2.Value, ref updateDataSources, ref updateOnAlerts, ref update);
                    refreshContents = true;
                }
                if (dict.TryGetValue($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {2}{ChartObjectSettingsLocalizationKeys.of_second_footprint}", out setting) && setting is SettingItemGroup v4)
                {
                    footprint4Content1.ApplySettings((IList<SettingItem>)v4.Value, ref updateDataSources, ref updateOnAlerts, ref update);
                    refreshContents = true;
                }

                if (dict.TryGetValue($"{ChartObjectSettingsLocalizationKeys.Visual_settings} {2}{ChartObjectSettingsLocalizationKeys.for_TPO_Ratio}", out setting) && setting is SettingItemGroup v6)
                {
                    footprint2Default.GeneralContentSettings.ApplySettings((IList<SettingItem>)v6.Value, ref updateDataSources, ref updateOnAlerts, ref update);
                    refreshContents = true;
                }

                if (refreshContents)
                {
                    OnContentsSettingsChanged?.Invoke();
                }
                if (dict.TryGetValue(NotifySignal, out setting))
                {
                    drawBarDuration = (bool)setting.Value;
                }

                if (dict.TryGetValue(NotifyDeltaPosColor, out setting))
                {
                    BarDurationColor = (Color)setting.Value;
                }


                if (dict.TryGetValue(ExtendLevels, out setting))
                {
					showBarDurationLabel = (bool)setting.Value;
                }
                // The filter settings, info box and event handler each receive the full incoming
                // list.
                settings.Settings = value;
                infoBox.Settings = value;
                eventHandler.Settings = value;
                if (updateDataSources)
                {
                    UpdateVolumeAnalysisDataSources();
                }

                if (updateOnAlerts)
                {
                    UpdateOnAlertThresholds();
                }

                if (update)
                {
                    UpdateExtensionLines(ClusterChartDataSourceUpdateReason.SettingsChanged);
                }

                // Applied last; the constructor had set this chart-level option to true.
                if (dict.TryGetValue(ClusterChartFilterSettings.VA_AVAILABLE_IN_VFC, out var setting1))
                {
                    chart.cashItemSeriesSettings.AllowVolumeAnalysisForcedAggregationLevel = (bool)setting1.Value;
                }
            }
        }

        /// <summary>
        /// Works on a freshly built list, so removing the item named by the literal affects only
        /// the returned copy. Only top-level items are searched.
        /// </summary>
        private IList<SettingItem> DefaultsSettingsWithoutObjectName()
        {
            var hide = Settings;
            var notificationSettings = hide.FirstOrDefault(t => t.Name == "Notifications in provided file");
            if (notificationSettings != null)
            {
                hide.Remove(notificationSettings);
            }
            return hide;
        }

        /// <summary>
        /// Example: if any content in either footprint, enabled or not at footprint level, shows
        /// BuyVolume or SellVolume, the manager computes full per-bar data. Otherwise it computes
        /// only stacked zones.
        /// </summary>
        private void OnContentChanged()
        {
            needUpdateHistory = true;
            imbalanceDataManager.OnlyCalculateStackedZones = !_volumeProfileFootprints.Any(t => t.ContentSettings.Any(c => c.Enabled && (c.Field == VolumeAnalysisField.BuyVolume || c.Field == VolumeAnalysisField.SellVolume)) || (t.GeneralContentSettings.Enabled && (t.GeneralContentSettings.Field == VolumeAnalysisField.BuyVolume || t.GeneralContentSettings.Field == VolumeAnalysisField.SellVolume)));
        }

        #region Defaults (inline toolbar)

        /// <summary>
        /// The settings used for defaults and templates, without the item removed by
        /// DefaultsSettingsWithoutObjectName.
        /// </summary>
        public IList<SettingItem> DefaultSetting => DefaultsSettingsWithoutObjectName();

        /// <summary> Method set renderer's settings as defauls for saving </summary>
        public void SetAsDefault()
        {
            // The constructor loads these defaults back through the same manager.
            ClusterChartDefaultSettingsManager.Instance.Save(this);
        }

        /// <summary> Method save settings as template </summary>
        public void SaveAsTemplate()
        {
            ClusterChartDefaultSettingsManager.Instance.SaveAsTemplate(this);
        }

        /// <summary> Collection of templates </summary>
        public IChartObjectTemplate[] AvailableTemplates
        {
            get
            {
                var templates = ClusterChartDefaultSettingsManager.Instance.GetTemplates(this);

                return templates;
            }
        }

        /// <summary> Method apply template of settings </summary>
        public void ApplyTemplate(IChartObjectTemplate template)
        {
            ClusterChartDefaultSettingsManager.Instance.ApplyTemplate(template, this, null);
        }

        /// <summary> Method rename template of settings </summary>
        public void RenameTemplate(IChartObjectTemplate template)
        {
            ClusterChartDefaultSettingsManager.Instance.RenameTemplate(template);
        }

        /// <summary> Method remove template </summary>
        public void RemoveTemplate(IChartObjectTemplate template)
        {
            ClusterChartDefaultSettingsManager.Instance.RemoveTemplate(template);
        }
        #endregion

        #endregion

        #region Dispose
        /// <summary>
        /// Releases the cached candle brushes and pens, unhooks the eight content subscriptions
        /// made in the constructor, disposes the label positions and the info box, and empties both
        /// alert maps.
        /// </summary>
        public void Dispose()
        {
            if (candleStickCache != null)
            {
                foreach (var cached in candleStickCache.Values)
                {
                    cached.Dispose();
                }
                candleStickCache.Clear();
            }
            if (footprint1Content1 != null)
            {
                footprint1Content1.EnableChanged -= OnContentChanged;
            }

            if (footprint2Content1 != null)
            {
                footprint2Content1.EnableChanged -= OnContentChanged;
            }

            if (footprint3Content1 != null)
            {
                footprint3Content1.EnableChanged -= OnContentChanged;
            }

            if (footprint4Content1 != null)
            {
                footprint4Content1.EnableChanged -= OnContentChanged;
            }

            if (footprint1Content1 != null)
            {
                footprint1Content1.FieldChanged -= OnContentChanged;
            }

            if (footprint2Content1 != null)
            {
                footprint2Content1.FieldChanged -= OnContentChanged;
            }

            if (footprint3Content1 != null)
            {
                footprint3Content1.FieldChanged -= OnContentChanged;
            }

            if (footprint4Content1 != null)
            {
                footprint4Content1.FieldChanged -= OnContentChanged;
            }

            labelPositions?.Dispose();
            infoBox?.Dispose();
            onAlertThresholds.Clear();
            alertTimesForPriceLevel.Clear();
        }
        #endregion

        /// <summary>
        /// Only marks the history for recalculation; the work happens in
        /// UpdateRequestedComponentsAsync.
        /// </summary>
        private void OnFilterSettingsChanged()
        {
            needUpdateHistory = true;
        }
    }
}
