/*
 * Draws an option-analytics chart for a set of positions. A toolbar with a chart-type combo and
 * Overlay and What-if buttons sits above an OptionsAnalyserChart in the same layout cell. Changes
 * to chart type, overlay, what-if parameters, settings or theme all lead to UpdateChartData. It
 * pulls a ChartCalculationsData snapshot through RequestChartCalculationsData, sweeps underlying
 * prices around the last price, and computes P/L with intrinsic value, or summed position Greeks,
 * at each price. Results go into fixed series slots for the main chart, the overlay axis and up to
 * five what-if lines. Initialize must run before any property setter, because the setters write
 * straight to the chart and toolbar items it creates.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using OptionAnalyticsPanel.AdditionalScreens.OptionAnalyticsPopupScreen.Screens;
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.Renderers;
using Options = TradingPlatform.BusinessLayer.Options;

namespace OptionAnalyticsPanel.InnerRenderers
{
    public class AnalyticsRenderer : GroupRenderer
    {
        /// <summary>
        /// Glyph placed on both toolbar buttons by GenerateButton.
        /// </summary>
        private const string DOT_GLYPH_CODE = "\uE966";

        /// <summary>
        /// Backing fields for the ChartType and OverlayType setters, which compare against them so
        /// that assigning the current value skips the redraw.
        /// </summary>
        private OptionAnalyticsChartType chartType;
        private OptionAnalyticsChartType overlayType;
        /// <summary>
        /// Decides whether UpdateChartData computes overlay points at all; actual overlay
        /// visibility also needs a single-position check to pass and an overlay type that differs
        /// from the chart type.
        /// </summary>
        private bool overlayEnabled;

        private OptionsAnalyserChart optionChart;
        private ToolBarRenderer optionChartToolbar;
        private ToolbarRendererComboBoxItem chartTypeComboItem;
        private ToolBarRendererButtonItem overlayButtonItem;
        private ToolBarRendererButtonItem whatIfButtonItem;

        /// <summary>
        /// Height of the toolbar strip: OnLayoutUpdated fixes the toolbar to it and Size adds it to
        /// the chart height.
        /// </summary>
        internal const int CHART_TOOLBAR_HEIGHT_PX = 27;

        /// <summary>
        /// Created in Initialize, so UpdateChartData can read Enabled before anything assigns a new
        /// instance through the property.
        /// </summary>
        private WhatIfParameters whatIfParameters;

        /// <summary>
        /// Backing values for the line colours. Each setter also forwards its colour to
        /// optionChart. Series colours are read through GetRequiredColor when UpdateChartData
        /// builds them, so a new colour appears on the lines only after the next rebuild.
        /// </summary>
        private Color deltaColor;
        private Color gammaColor;
        private Color thetaColor;
        private Color vegaColor;
        private Color rhoColor;
        private Color pnLColor;
        private Color intristicColor;

        public override bool Visible
        {
            get
            {
                return base.Visible;
            }
            set
            {
                // The chart and toolbar are laid out as separate elements, so visibility is copied
                // to both; this needs Initialize to have created them.
                base.Visible = value;
                optionChart.Layout.Visible = value;
                optionChartToolbar.Layout.Visible = value;
            }
        }

        public OptionAnalyticsChartType ChartType
        {
            get
            {
                return chartType;
            }
            set
            {
                // A missing combo selection forces the body even when value equals the stored
                // field. That is how the first assignment from Initialize gets the combo entry
                // selected.
                if (chartType != value || (chartTypeComboItem?.SelectedItem == null))
                {
                    // The field is stored before the combo is touched. If the new selection raises
                    // ValueChanged, the handler re-enters with an equal value and a non-null
                    // selection, so the condition fails and no second redraw happens.
                    chartType = value;
                    if ((chartTypeComboItem?.SelectedItem == null) || (((OptionAnalyticsChartType?)chartTypeComboItem?.SelectedItem?.Value) != value))
                    {
                        // Entries are matched by their integer Value; FirstOrDefault gives null
                        // when no localized entry carries that number.
                        chartTypeComboItem.SelectedItem = OptionAnalyticsUtils.GetLocalizedOptionChartTypes().FirstOrDefault(c => c.Value.Equals((int)value));
                    }
                    // A chart-type change rescales all axes and refits the overlay window.
                    UpdateChartData(true, true);
                }
            }
        }

        public OptionAnalyticsChartType OverlayType
        {
            get
            {
                return overlayType;
            }
            set
            {
                if (overlayType != value)
                {
                    overlayType = value;

                    // The local shadows the chartType field only inside this block; it is the
                    // combo entry whose title goes into the button caption, as "OVERLAY (title)".
                    ComboItem chartType = OptionAnalyticsUtils.GetLocalizedOptionChartTypes().FirstOrDefault(c => c.Value.Equals((int)value));
                    // An overlay value with no matching entry keeps the previous caption but still
                    // triggers the redraw.
                    if (chartType != null)
                    {
                        overlayButtonItem.Text = $"{loc._("Overlay").ToUpper()} ({chartType.Title})";
                    }

                    // Keeps the current X and Y scales but refits the overlay window, then flags
                    // the toolbar background for repaint so the new caption shows.
                    UpdateChartData(false, true);
                    optionChartToolbar.BGisDirty();
                }
            }
        }

        /// <summary>
        /// The chart bounds plus the toolbar strip, e.g. a 600 by 400 chart reports 600 by 427.
        /// </summary>
        public override Size Size => new Size(optionChart.Bounds.Width, optionChart.Bounds.Height + CHART_TOOLBAR_HEIGHT_PX);

        public bool OverlayEnabled
        {
            get
            {
                return overlayEnabled;
            }
            set
            {
                // Unlike OverlayType there is no equality check: every assignment syncs the button
                // state and recomputes. Scales are kept, and resetOverlay keeps its default of
                // true, so the overlay window is refitted.
                overlayEnabled = value;
                overlayButtonItem.Active = overlayEnabled;
                optionChartToolbar.BGisDirty();
                this.UpdateChartData(resetScale: false);
            }
        }

        /// <summary>
        /// Sole source of positions, pricing model, strikes and underlier. With no subscriber, or
        /// one returning null, UpdateChartData and the info window return without changes. With
        /// several subscribers, only the last one's result is used, as with any multicast Func.
        /// </summary>
        public event Func<ChartCalculationsData> RequestChartCalculationsData;

        public WhatIfParameters WhatIfParameters
        {
            get
            {
                return whatIfParameters;
            }
            set
            {
                // value must be non-null because Enabled is read after the recompute. The
                // recompute keeps both the scales and the overlay window, and then the button's
                // Active state follows Enabled.
                whatIfParameters = value;
                this.UpdateChartData(false, false);

                whatIfButtonItem.Active = value.Enabled;
                optionChartToolbar.BGisDirty();
            }
        }

        public Color DeltaColor
        {
            get
            {
                return deltaColor;
            }
            set
            {
                deltaColor = value;
                optionChart.DeltaColor = value;
            }
        }

        public Color GammaColor
        {
            get
            {
                return gammaColor;
            }
            set
            {
                gammaColor = value;
                optionChart.GammaColor = value;
            }
        }

        public Color ThetaColor
        {
            get
            {
                return thetaColor;
            }
            set
            {
                thetaColor = value;
                optionChart.ThetaColor = value;
            }
        }

        public Color VegaColor
        {
            get
            {
                return vegaColor;
            }
            set
            {
                vegaColor = value;
                optionChart.VegaColor = value;
            }
        }

        public Color RhoColor
        {
            get
            {
                return rhoColor;
            }
            set
            {
                rhoColor = value;
                optionChart.RhoColor = value;
            }
        }

        public Color PnLColor
        {
            get
            {
                return pnLColor;
            }
            set
            {
                pnLColor = value;
                optionChart.PnLColor = value;
            }
        }

        public Color IntristicColor
        {
            get
            {
                return intristicColor;
            }
            set
            {
                intristicColor = value;
                optionChart.IntristicColor = value;
            }
        }

        /// <summary>
        /// All child renderers are created in Initialize, not in the constructor.
        /// </summary>
        public AnalyticsRenderer(INativeWindow window) : base(window)
        {
        }

        public override void Initialize()
        {
            base.Initialize();

            whatIfParameters = new WhatIfParameters();

            // setup chart
            optionChart = new OptionsAnalyserChart(Window, new List<ChartBaseSeries>() { new EvnorixChartXYSeries() });
            // Hover info for a price on the chart is filled in by
            // OptionChart_OnCalculateOptionInfoWindow.
            optionChart.OnCalculateOptionInfoWindow += OptionChart_OnCalculateOptionInfoWindow;
            optionChart.OnThemeChanged();

            // Shown when the chart gets the empty series that UpdateChartData sends for a position
            // list with no entries.
            optionChart.NoDataMessage = loc._("Empty positions list");
            optionChart.NoDataDescription = loc._("You need to have paper positions\r\nto see Analyser Chart");

            // setup toolbar
            optionChartToolbar = new ToolBarRenderer(Window);
            optionChartToolbar.Initialize();
            optionChartToolbar.Padding = new NativeThickness(5, 3, 0, 2);

            optionChartToolbar.AddItem(chartTypeComboItem = new ToolbarRendererComboBoxItem()
            {
                Height = 20,
                Width = 95,
                TextCorrectionY = -2,
                Padding = 5,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
                Items = OptionAnalyticsUtils.GetLocalizedOptionChartTypes()
            });

            // separator
            optionChartToolbar.AddItem(new ToolBarRendererSeparatorItem { Padding = 5, Size = 20, StartCoord = 3 });

            // Both buttons share one template. Their captions come from localization keys, and the
            // OverlayType setter rewrites the overlay caption afterwards.
            optionChartToolbar.AddItem(overlayButtonItem = GenerateButton(loc.key("Overlay")));
            optionChartToolbar.AddItem(whatIfButtonItem = GenerateButton(loc.key("What if")));

            // The click handlers only open popups; the buttons' Active state is set by the
            // OverlayEnabled and WhatIfParameters setters.
            overlayButtonItem.OnMouseClick += OverlayButtonItem_OnMouseClick;
            whatIfButtonItem.OnMouseClick += WhatIfButtonItem_OnMouseClick;

            // setup default values
            ChartType = OptionAnalyticsChartType.PL;
            // Overlay starts as Delta but switched off. The button caption therefore already names
            // the overlay type while the button is inactive.
            OverlayType = OptionAnalyticsChartType.Delta;
            OverlayEnabled = false;

            // The Greek colours are fixed defaults. The PnL and intrinsic colours come from the
            // current theme, and the Settings setter can replace all of them.
            DeltaColor = Color.FromArgb(137, 3, 159);
            GammaColor = Color.FromArgb(232, 186, 68);
            ThetaColor = Color.FromArgb(245, 0, 97);
            VegaColor = Color.FromArgb(0, 165, 148);
            RhoColor = Color.FromArgb(44, 187, 50);
            PnLColor = Application.Instance.Themes.SelectedTheme.InfoColor;
            // The ValueChanged subscription comes after these assignments, so the default chart
            // type set above does not route back through the combo handler.
            IntristicColor = Application.Instance.Themes.SelectedTheme.DangerColor;

            // add event handlers
            chartTypeComboItem.ValueChanged += ChartTypeComboItem_ValueChanged;
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // A theme change resets the PnL and intrinsic colours to the theme's info and danger
            // colours, replacing any value loaded from Settings.
            PnLColor = Application.Instance.Themes.SelectedTheme.InfoColor;
            IntristicColor = Application.Instance.Themes.SelectedTheme.DangerColor;

            // Active button text uses the theme's success colour; the null checks skip this when
            // the buttons do not exist yet.
            if (overlayButtonItem != null)
            {
                overlayButtonItem.FontBrushActive = new SolidBrush(Application.Instance.Themes.SelectedTheme.SuccessColor);
            }
            if (whatIfButtonItem != null)
            {
                whatIfButtonItem.FontBrushActive = new SolidBrush(Application.Instance.Themes.SelectedTheme.SuccessColor);
            }

            optionChart.OnThemeChanged();
            optionChartToolbar.OnThemeChanged();

            // Rebuilds the series so they take up the new colours, keeping the scales and the
            // overlay window.
            this.UpdateChartData(false, false);
        }

        private void WhatIfButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            // Popup anchor in screen coordinates: just below the button and 55 px left of its left
            // edge.
            Point point = optionChartToolbar.PointToScreen(whatIfButtonItem.ClientRectangle.Location.X, whatIfButtonItem.ClientRectangle.Location.Y);
            Point location = new Point(point.X - 55, point.Y + whatIfButtonItem.ClientRectangle.Height);
            // Opens the popup plugin in what-if mode. This renderer is passed as the parameter,
            // and the screen point is passed under "POSITION".
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "OptionAnalyticsPopupScreen",
                Parameters = new PluginParameters("PARAMETER", new OptionAnalyticsPopupParameters()
                {
                    ScreenType = OptionAnalyticsPopupScreenType.WhatIf,
                    Parameter = this
                }).Add("POSITION", location)
            });
        }

        /// <summary>
        /// Same anchoring and command as the what-if button, but with the Overlay screen type.
        /// </summary>
        private void OverlayButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            Point point = optionChartToolbar.PointToScreen(overlayButtonItem.ClientRectangle.Location.X, overlayButtonItem.ClientRectangle.Location.Y);
            Point location = new Point(point.X - 55, point.Y + overlayButtonItem.ClientRectangle.Height);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "OptionAnalyticsPopupScreen",
                Parameters = new PluginParameters("PARAMETER", new OptionAnalyticsPopupParameters()
                {
                    ScreenType = OptionAnalyticsPopupScreenType.Overlay,
                    Parameter = this
                }).Add("POSITION", location)
            });
        }

        private void ChartTypeComboItem_ValueChanged()
        {
            // Requires a selected item; the ChartType setter then skips work when the value is
            // unchanged.
            ChartType = (OptionAnalyticsChartType)chartTypeComboItem.SelectedItem.Value;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Adds to the list returned by base.Settings. A never-visible group stores chart
                // type, overlay type and overlay flag as plain values, and a visible group exposes
                // the seven line colours.
                IList<SettingItem> settings = base.Settings;

                var hiddenGroup = new List<SettingItem>
                {
                    new SettingItemInteger("ChartType", (int)ChartType) { VisibilityMode = VisibilityMode.Never },
                    new SettingItemInteger("OverlayType", (int)OverlayType) { VisibilityMode = VisibilityMode.Never },
                    new SettingItemBoolean("OverlayEnabled", OverlayEnabled) { VisibilityMode = VisibilityMode.Never }
                };
                settings.Add(new SettingItemGroup("HiddenGroup", hiddenGroup));

                var lineColorsGroup = new List<SettingItem>();
                var separatorGroup100 = new SettingItemSeparatorGroup(loc._("Line colors"), 100);
                // Keys differ from the property names: "TimeColor" holds PnLColor and "InnerColor"
                // holds IntristicColor, and the setter reads the same keys.
                lineColorsGroup.Add(new SettingItemColor("TimeColor", PnLColor) { Text = loc._("Time value"), SeparatorGroup = separatorGroup100 });
                lineColorsGroup.Add(new SettingItemColor("InnerColor", IntristicColor) { Text = loc._("Inner value"), SeparatorGroup = separatorGroup100 });
                lineColorsGroup.Add(new SettingItemColor("DeltaColor", DeltaColor) { Text = loc._("Delta"), SeparatorGroup = separatorGroup100 });
                lineColorsGroup.Add(new SettingItemColor("GammaColor", GammaColor) { Text = loc._("Gamma"), SeparatorGroup = separatorGroup100 });
                lineColorsGroup.Add(new SettingItemColor("ThetaColor", ThetaColor) { Text = loc._("Theta"), SeparatorGroup = separatorGroup100 });
                lineColorsGroup.Add(new SettingItemColor("VegaColor", VegaColor) { Text = loc._("Vega"), SeparatorGroup = separatorGroup100 });
                lineColorsGroup.Add(new SettingItemColor("RhoColor", RhoColor) { Text = loc._("Rho"), SeparatorGroup = separatorGroup100 });

                settings.Add(new SettingItemGroup("LineColorsGroup", lineColorsGroup));

                return settings;
            }
            set
            {
                // Every group and item is optional; a missing or differently typed entry leaves
                // the current value in place. ChartType, OverlayType and OverlayEnabled each
                // recompute through their own setters, in that order.
                base.Settings = value;

                var hiddenGroup = value.GetItemByName("HiddenGroup") as SettingItemGroup;
                if (hiddenGroup is not null)
                {
                    var settingItems = hiddenGroup.Value as List<SettingItem>;
                    if (settingItems != null)
                    {
                        if (settingItems.GetItemByName("ChartType") is SettingItemInteger chartType)
                        {
                            // The stored integer is cast back without range checks; an unknown
                            // value still reaches the setter and falls to DeltaColor in
                            // GetRequiredColor.
                            ChartType = (OptionAnalyticsChartType)(int)chartType.Value;
                        }

                        if (settingItems.GetItemByName("OverlayType") is SettingItemInteger overlayType)
                        {
                            OverlayType = (OptionAnalyticsChartType)(int)overlayType.Value;
                        }

                        if (settingItems.GetItemByName("OverlayEnabled") is SettingItemBoolean overlayEnabled)
                        {
                            OverlayEnabled = (bool)overlayEnabled.Value;
                        }
                    }
                }

                var lineColorsGroup = value.GetItemByName("LineColorsGroup") as SettingItemGroup;
                if (lineColorsGroup is not null)
                {
                    var settingItems = lineColorsGroup.Value as List<SettingItem>;
                    if (settingItems != null)
                    {
                        // Colour setters only store and forward, so the single recompute after all
                        // of them rebuilds the series in the new colours. It runs only when the
                        // colour group and its list are present.
                        if (settingItems.GetItemByName("InnerColor") is SettingItemColor innerColor)
                        {
                            IntristicColor = (Color)innerColor.Value;
                        }

                        if (settingItems.GetItemByName("TimeColor") is SettingItemColor timeColor)
                        {
                            PnLColor = (Color)timeColor.Value;
                        }

                        if (settingItems.GetItemByName("DeltaColor") is SettingItemColor deltaColor)
                        {
                            DeltaColor = (Color)deltaColor.Value;
                        }

                        if (settingItems.GetItemByName("GammaColor") is SettingItemColor gammaColor)
                        {
                            GammaColor = (Color)gammaColor.Value;
                        }

                        if (settingItems.GetItemByName("ThetaColor") is SettingItemColor thetaColor)
                        {
                            ThetaColor = (Color)thetaColor.Value;
                        }

                        if (settingItems.GetItemByName("VegaColor") is SettingItemColor vegaColor)
                        {
                            VegaColor = (Color)vegaColor.Value;
                        }

                        if (settingItems.GetItemByName("RhoColor") is SettingItemColor rhoColor)
                        {
                            RhoColor = (Color)rhoColor.Value;
                        }

                        UpdateChartData(resetScale: false);
                    }
                }
            }
        }

        /// <summary>
        /// Puts the toolbar and chart into the same grid cell and span. The toolbar is top-aligned
        /// with a fixed 27 px height and its own ToolbarMargin, while the chart uses Margin, so the
        /// two margins in the position decide how the chart clears the toolbar strip.
        /// </summary>
        internal void OnLayoutUpdated(OptionAnalyticsRendererPosition analyzerPosition)
        {
            if (optionChartToolbar != null)
            {
                optionChartToolbar.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                optionChartToolbar.Layout.Height = CHART_TOOLBAR_HEIGHT_PX;
                optionChartToolbar.Layout.Row = analyzerPosition.Row;
                optionChartToolbar.Layout.RowSpan = analyzerPosition.RowSpan;
                optionChartToolbar.Layout.Margin = analyzerPosition.ToolbarMargin;
                optionChartToolbar.Layout.Column = analyzerPosition.Column;
                optionChartToolbar.Layout.ColumnSpan = analyzerPosition.ColumnSpan;
            }

            if (optionChart != null)
            {
                optionChart.Layout.Margin = analyzerPosition.Margin;
                optionChart.Layout.Column = analyzerPosition.Column;
                optionChart.Layout.ColumnSpan = analyzerPosition.ColumnSpan;
                optionChart.Layout.Row = analyzerPosition.Row;
                optionChart.Layout.RowSpan = analyzerPosition.RowSpan;
            }
        }

        public override void Dispose()
        {
            // Null-conditional calls let Dispose run even if Initialize never created the
            // children.
            base.Dispose();

            optionChart?.Dispose();
            optionChartToolbar?.Dispose();
        }

        /// <summary>
        /// resetScale refits the X, Y and overlay-Y axes, and resetOverlay refits the overlay
        /// window. Any exception is logged and leaves the chart showing whatever it last received.
        /// </summary>
        public void UpdateChartData(bool resetScale = true, bool resetOverlay = true)
        {
            try
            {
                //init
                var resultSeries = new EvnorixChartXYSeries() { color = GetRequiredColor(ChartType) };
                // Only the PL type gets an intrinsic-value series, for both the main chart and the
                // overlay; for other types that slot later gets an empty series.
                EvnorixChartXYSeries resultIntrinsicValueSeries = null;

                if (ChartType == OptionAnalyticsChartType.PL)
                {
                    resultIntrinsicValueSeries = new EvnorixChartXYSeries() { color = IntristicColor };
                }

                var resultOverlaySeries = new EvnorixChartXYSeries() { color = GetRequiredColor(OverlayType) };
                EvnorixChartXYSeries resultOverlayIntrinsicValueSeries = null;

                if (OverlayType == OptionAnalyticsChartType.PL)
                {
                    resultOverlayIntrinsicValueSeries = new EvnorixChartXYSeries() { color = IntristicColor };
                }

                // When the overlay type equals the chart type, overlay points copy the main values
                // per price instead of recomputing them.
                bool overlapsData = OverlayType == this.ChartType;

                // Five what-if series in the main chart colour; what-if line j always fills series
                // j.
                EvnorixChartXYSeries[] whatifResultSeries = new EvnorixChartXYSeries[5];
                for (int i = 0; i < 5; i++)
                {
                    whatifResultSeries[i] = new EvnorixChartXYSeries() { color = GetRequiredColor(ChartType) };
                }

                // One snapshot serves the whole sweep, so every price point uses the same
                // positions and model.
                ChartCalculationsData calcData = RequestChartCalculationsData?.Invoke();

                if (calcData == null)
                {
                    return;
                }

                // With no positions, both charts get only empty placeholder series, and axes,
                // precision and base price are left untouched.
                if (calcData.Positions.Count == 0)
                {
                    optionChart.UpdateSeries(new List<ChartBaseSeries>()
                    {
                        new EvnorixChartXYSeries(), new EvnorixChartXYSeries(), new EvnorixChartXYSeries(),
                        new EvnorixChartXYSeries(), new EvnorixChartXYSeries(), new EvnorixChartXYSeries(),
                        new EvnorixChartXYSeries(), new EvnorixChartXYSeries()
                    });
                    optionChart.UpdateOverlaySeries(new List<ChartBaseSeries>()
                    {
                        new EvnorixChartXYSeries(), new EvnorixChartXYSeries(), new EvnorixChartXYSeries(),
                        new EvnorixChartXYSeries(), new EvnorixChartXYSeries(), new EvnorixChartXYSeries()
                    });
                    return;
                }

                // For Gamma, Rho, Theta and Vega, a lone non-option position counts as the
                // single-position case. It hides the time line and volatility renderers on the
                // main chart, and the overlay flag hides the overlay.
                bool calculateOnlySinglePositions = (ChartType == OptionAnalyticsChartType.Gamma
                    || ChartType == OptionAnalyticsChartType.Rho || ChartType == OptionAnalyticsChartType.Theta
                    || ChartType == OptionAnalyticsChartType.Vega);
                bool singlePosition = calculateOnlySinglePositions && calcData.Positions.Count == 1
                    && calcData.Positions[0].Symbol.SymbolType != SymbolType.Options;

                bool calculateOnlySinglePositionsOverlay = (OverlayType == OptionAnalyticsChartType.Gamma
                    || OverlayType == OptionAnalyticsChartType.Rho || OverlayType == OptionAnalyticsChartType.Theta
                    || OverlayType == OptionAnalyticsChartType.Vega);
                bool singlePositionOverlay = calculateOnlySinglePositionsOverlay && calcData.Positions.Count == 1
                    && calcData.Positions[0].Symbol.SymbolType != SymbolType.Options;

                // The sweep is centred on the last price using the wider side. Example: last 100
                // with strikes 60 to 130 gives delta 40 and range 60 to 140. If that side exceeds
                // the last price, delta becomes last minus MinStrike: for last 100 and strikes 20
                // to 300, delta 200 becomes 80 and the range is 20 to 180.
                double stepSize = calcData.Underlier.TickSize;
                double leftBoundaryValue = calcData.MinStrike, rightBoundaryValue = calcData.MaxStrike;
                double centerValue = calcData.Underlier.Last;

                double delta = Math.Max(centerValue - leftBoundaryValue, rightBoundaryValue - centerValue);
                if (delta > centerValue)
                {
                    delta = centerValue - calcData.MinStrike;
                }

                leftBoundaryValue = centerValue - delta;
                rightBoundaryValue = centerValue + delta;

                // Step multiplier in ticks, aiming at about 1000 points, rounded down to a
                // multiple of 5 with a minimum of 1. Examples for tick 0.01: width 100 gives 10,
                // step 0.1 and 1000 points. Width 30 gives 3, which rounds to 0 and is raised to
                // 1. Width 5 gives 0.5, which is kept, so the step is 0.005 and there are still
                // 1000 points.
                double predictedStepsCount = (rightBoundaryValue - leftBoundaryValue) / stepSize / 1000d;
                if (predictedStepsCount > 1)
                {
                    predictedStepsCount = Math.Max(1, (int)(predictedStepsCount / 5) * 5);
                }

                stepSize = stepSize * predictedStepsCount;

                // A zero step, from a zero tick size or a zero-width range, would never advance
                // the loop below.
                if (stepSize == 0)
                {
                    return;
                }

                // The sweep is half-open, so rightBoundaryValue itself is not plotted.
                for (double value = leftBoundaryValue; value < rightBoundaryValue; value += stepSize)
                {
                    // main base price calculation
                    double theorPrice = value;
                    double resValue = 0, intristicValue = 0;
                    switch (this.ChartType)
                    {
                        case OptionAnalyticsChartType.PL:
                            // The main P/L curve has no time or volatility shift; its intrinsic
                            // output feeds the PL intrinsic series.
                            CalculatePnL(calcData.PricingModel, calcData.Positions, theorPrice, 0, 0,
                                calcData.InterestRatePercent, calcData.IVCalculationPriceType, out intristicValue,
                                out resValue);
                            break;
                        case OptionAnalyticsChartType.Delta:
                        case OptionAnalyticsChartType.Gamma:
                        case OptionAnalyticsChartType.Rho:
                        case OptionAnalyticsChartType.Theta:
                        case OptionAnalyticsChartType.Vega:
                            resValue = CalculateGreeksChartData(calcData.PricingModel, this.ChartType, calcData.Positions,
                                theorPrice, calcData.InterestRatePercent, calcData.IVCalculationPriceType, 0, 0);

                            break;
                    }

                    resultSeries.data.Add(new EvnorixXYSeriesData(theorPrice, resValue));
                    if (resultIntrinsicValueSeries != null)
                    {
                        resultIntrinsicValueSeries.data.Add(new EvnorixXYSeriesData(theorPrice, intristicValue));
                    }

                    if (OverlayEnabled)
                    {
                        // The main values are cleared first, so a non-PL overlay never inherits
                        // the main intrinsic value.
                        resValue = 0;
                        intristicValue = 0;

                        if (overlapsData)
                        {
                            // Takes the point just appended to the main series. Without an
                            // intrinsic series the overlay intrinsic stays 0.
                            resValue = resultSeries.data.Last().y;
                            intristicValue = resultIntrinsicValueSeries?.data.Last().y ?? 0;
                        }
                        else
                        {
                            switch (this.OverlayType)
                            {
                                case OptionAnalyticsChartType.PL:
                                    CalculatePnL(calcData.PricingModel, calcData.Positions, theorPrice, 0, 0,
                                        calcData.InterestRatePercent, calcData.IVCalculationPriceType, out intristicValue,
                                        out resValue);
                                    break;
                                case OptionAnalyticsChartType.Delta:
                                case OptionAnalyticsChartType.Gamma:
                                case OptionAnalyticsChartType.Rho:
                                case OptionAnalyticsChartType.Theta:
                                case OptionAnalyticsChartType.Vega:
                                    // The overlay Greeks are computed at the same price with both
                                    // shifts left at their default of 0.
                                    resValue = CalculateGreeksChartData(calcData.PricingModel, this.OverlayType,
                                        calcData.Positions, theorPrice, calcData.InterestRatePercent, calcData.IVCalculationPriceType);
                                    break;
                            }
                        }

                        resultOverlaySeries.data.Add(new EvnorixXYSeriesData(theorPrice, resValue));
                        if (resultOverlayIntrinsicValueSeries != null)
                        {
                            resultOverlayIntrinsicValueSeries.data.Add(new EvnorixXYSeriesData(theorPrice, intristicValue));
                        }
                    }

                    if (this.WhatIfParameters.Enabled)
                    {
                        for (int j = 0; j < this.WhatIfParameters.Lines.Count; j++)
                        {
                            if (this.WhatIfParameters.Lines[j].Enabled)
                            {
                                double value2 = 0, value3;
                                // Each enabled line gets a time shift and an IV shift. For Time,
                                // the fixed value is the time shift and the line value is the IV
                                // shift; for Volatility it is the other way round. For any other
                                // WhatIfType, both shifts take the line value.
                                double shift = ((this.WhatIfParameters.WhatIfType == WhatIfType.Time) ? this.WhatIfParameters.FixedValue : this.WhatIfParameters.Lines[j].Value);
                                double ivShift = ((this.WhatIfParameters.WhatIfType == WhatIfType.Volatility) ? this.WhatIfParameters.FixedValue : this.WhatIfParameters.Lines[j].Value);
                                switch (this.ChartType)
                                {
                                    case OptionAnalyticsChartType.PL:
                                        CalculatePnL(calcData.PricingModel, calcData.Positions, theorPrice, shift, ivShift,
                                            calcData.InterestRatePercent, calcData.IVCalculationPriceType, out value3, out value2);
                                        break;
                                    case OptionAnalyticsChartType.Delta:
                                    case OptionAnalyticsChartType.Gamma:
                                    case OptionAnalyticsChartType.Rho:
                                    case OptionAnalyticsChartType.Theta:
                                    case OptionAnalyticsChartType.Vega:
                                        value2 = CalculateGreeksChartData(calcData.PricingModel, this.ChartType, calcData.Positions,
                                            theorPrice, calcData.InterestRatePercent, calcData.IVCalculationPriceType, shift, ivShift);
                                        break;
                                }

                                // Disabled lines leave their series empty but keep their slot, so
                                // the line-to-slot mapping never shifts.
                                whatifResultSeries[j].data.Add(new EvnorixXYSeriesData(theorPrice, value2));
                            }
                        }
                    }
                }

                // pricing
                VariableTick tick = calcData.Underlier.FindVariableTick(calcData.Underlier.Last);
                // X precision follows the variable tick at the last price, falling back to 5
                // digits when none is found. Both Y axes always use 5.
                optionChart.XPrecision = (int?)tick?.Precision ?? 5;
                optionChart.YPrecision = 5;
                optionChart.YOverlayPrecision = 5;

                optionChart.BasePriceRenderer.BasePrice = calcData.Underlier.Last;

                // updated chart
                List<ChartBaseSeries> list = new List<ChartBaseSeries>() { new EvnorixChartXYSeries() };
                // Main slots are: 0 empty, 1 result, 2 intrinsic or empty, and 3 to 7 the what-if
                // lines or empties. That is 8 series in every case, the same count as the
                // no-position branch.
                list.Add(resultSeries); list.Add(resultIntrinsicValueSeries ?? new EvnorixChartXYSeries());
                if (this.WhatIfParameters.Enabled)
                {
                    list.AddRange(whatifResultSeries);
                }
                else
                {
                    list.Add(new EvnorixChartXYSeries());
                    list.Add(new EvnorixChartXYSeries());
                    list.Add(new EvnorixChartXYSeries());
                    list.Add(new EvnorixChartXYSeries());
                    list.Add(new EvnorixChartXYSeries());
                }

                // Uses the main chart type's single-position flag; the overlay flag only affects
                // OverlayVisible.
                optionChart.TimeLineRenderer.Visible = !singlePosition;
                for (int i = 0; i < optionChart.VolatilityRenderers.Count; i++)
                {
                    optionChart.VolatilityRenderers[i].Visible = !singlePosition;
                }

                optionChart.UpdateSeries(list);

                // updated overlay chart
                List<ChartBaseSeries> overlayListSeries = new List<ChartBaseSeries>() { new EvnorixChartXYSeries(), resultOverlaySeries,
                    resultOverlayIntrinsicValueSeries ?? new EvnorixChartXYSeries(), new EvnorixChartXYSeries(),
                    new EvnorixChartXYSeries(), new EvnorixChartXYSeries(), new EvnorixChartXYSeries(), new EvnorixChartXYSeries() };

                // The overlay shows only when it is enabled, not hidden by the single-position
                // rule, and of a different type from the main chart. Matching types still get
                // overlay data but stay hidden.
                optionChart.OverlayVisible = (OverlayEnabled && !singlePositionOverlay) && !(ChartType == OverlayType);
                optionChart.UpdateOverlaySeries(overlayListSeries);

                if (resetOverlay)
                {
                    optionChart.AutoFitOverlayWindow();
                }

                // The deviation scale range is refreshed from the underlier on every rebuild,
                // whatever resetScale says.
                optionChart.DeviationScaleRenderer.UpdateRange(calcData.Underlier);

                if (resetScale)
                {
                    optionChart.ResetScales(AxisTypes.X | AxisTypes.Y | AxisTypes.OverlayY);
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Sums Quantity times the model's Greek at calculatedPrice over all positions, with
        /// Quantity used as signed and no Side adjustment. Non-option positions, or options without
        /// an underlier, add their quantity directly for Delta. For other Greeks they continue to
        /// the IsCalculationAllowed check like any option. shift is passed to the model unchanged.
        /// </summary>
        private static double CalculateGreeksChartData(Options.PriceModel pricingModel, OptionAnalyticsChartType chartType, List<PositionContainer> allPositions, double calculatedPrice,
            double interestRate, Options.OptionPriceType IVCalculationPriceType, double shift = 0, double ivShift = 0)
        {
            double result = 0;
            for (int i = 0; i < allPositions.Count; i++)
            {
                if (allPositions[i].Symbol.SymbolType != SymbolType.Options || allPositions[i].Symbol.Underlier == null)
                {
                    if (chartType == OptionAnalyticsChartType.Delta)
                    {
                        result += allPositions[i].Quantity;
                        continue;
                    }
                }

                if (pricingModel.IsCalculationAllowed(allPositions[i].Symbol, Options.OptionPriceType.IV))
                {
                    double iv = allPositions[i].GetIV(pricingModel, IVCalculationPriceType, interestRate);
                    if (ivShift != 0)
                    {
                        // ivShift is in percentage points: an iv of 0.20 with ivShift 5 becomes
                        // 0.25. The result is clamped at 0, so ivShift -30 on 0.20 gives 0.
                        iv = Math.Max(0, iv + ivShift / 100);
                    }

                    switch (chartType)
                    {
                        case OptionAnalyticsChartType.Delta:
                        {
                            result += allPositions[i].Quantity * pricingModel.Delta(
                                allPositions[i].Symbol.ExpirationDate,
                                allPositions[i].Symbol.StrikePrice,
                                allPositions[i].Symbol.OptionType,
                                calculatedPrice, iv, interestRate, shift);
                        }
                            break;
                        case OptionAnalyticsChartType.Gamma:
                        {
                            result += allPositions[i].Quantity * pricingModel.Gamma(
                                allPositions[i].Symbol.ExpirationDate,
                                allPositions[i].Symbol.StrikePrice,
                                allPositions[i].Symbol.OptionType,
                                calculatedPrice, iv, interestRate, shift);
                        }
                            break;
                        case OptionAnalyticsChartType.Rho:
                        {
                            result += allPositions[i].Quantity * pricingModel.Rho(
                                allPositions[i].Symbol.ExpirationDate,
                                allPositions[i].Symbol.StrikePrice,
                                allPositions[i].Symbol.OptionType,
                                calculatedPrice, iv, interestRate, shift);
                        }
                            break;
                        case OptionAnalyticsChartType.Theta:
                        {
                            result += allPositions[i].Quantity * pricingModel.Theta(
                                allPositions[i].Symbol.ExpirationDate,
                                allPositions[i].Symbol.StrikePrice,
                                allPositions[i].Symbol.OptionType,
                                calculatedPrice, iv, interestRate, shift);
                        }
                            break;
                        case OptionAnalyticsChartType.Vega:
                        {
                            result += allPositions[i].Quantity * pricingModel.Vega(
                                allPositions[i].Symbol.ExpirationDate,
                                allPositions[i].Symbol.StrikePrice,
                                allPositions[i].Symbol.OptionType,
                                calculatedPrice, iv, interestRate, shift);
                        }
                            break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Totals per-position intrinsic P/L and modelled P/L, both net of the open price, into the
        /// two out values. Options use Abs(Quantity) with direction from Side. Their modelled value
        /// comes from TheorPrice with timeShift and the shifted IV.
        /// </summary>
        private static void CalculatePnL(Options.PriceModel priceModel, List<PositionContainer> allPositions, double calculatedPrice, double timeShift, double IVShift,
            double interestRate, Options.OptionPriceType optionPriceType, out double intristicValue, out double nl)
        {
            intristicValue = 0;
            nl = 0;
            double result_intrinstric_value = 0;
            double result_nl = 0;

            for (int i = 0; i < allPositions.Count; i++)
            {
                PositionContainer pos = allPositions[i];
                double openPrice = pos.OpenPrice;

                int daysToExpiration = Options.OptionMath.CalculateDaysToExpire(pos.Symbol.ExpirationDate);

                if (pos.Symbol.SymbolType == SymbolType.Options)
                {
                    double iv = allPositions[i].GetIV(priceModel, optionPriceType, interestRate);
                    if (IVShift != 0)
                    {
                        iv = Math.Max(0, iv + IVShift / 100);
                    }

                    if (pos.Symbol.OptionType == OptionType.Call)
                    {
                        // Long call: payoff minus premium paid. With strike 100, qty 2 and open 3,
                        // price 110 gives 10*2 - 2*3 = 14, and price 95 gives -6.
                        if (pos.Side == Side.Buy)
                        {
                            if ((calculatedPrice - pos.Symbol.StrikePrice) > 0)
                            {
                                intristicValue = (calculatedPrice - pos.Symbol.StrikePrice) * Math.Abs(pos.Quantity) -
                                                 Math.Abs(pos.Quantity) * openPrice;
                            }
                            else
                            {
                                intristicValue = 0 - Math.Abs(pos.Quantity) * openPrice;
                            }

                            double currentMarketPrice = priceModel.TheorPrice(pos.Symbol.ExpirationDate, pos.Symbol.StrikePrice, pos.Symbol.OptionType,
                                calculatedPrice, iv, interestRate, timeShift);
                            nl = currentMarketPrice * Math.Abs(pos.Quantity) - Math.Abs(pos.Quantity) * openPrice;
                        }
                        else if (pos.Side == Side.Sell)
                        {
                            // Short call mirrors the long case as premium received minus payoff.
                            // Strike 100, price 110, qty 1, open 4 gives -10 + 4 = -6; at or below
                            // strike it is +4.
                            if ((calculatedPrice - pos.Symbol.StrikePrice) > 0)
                            {
                                intristicValue = -1 * (calculatedPrice - pos.Symbol.StrikePrice) *
                                                 Math.Abs(pos.Quantity) + Math.Abs(pos.Quantity) * openPrice;
                            }

                            if ((calculatedPrice - pos.Symbol.StrikePrice) <= 0)
                            {
                                intristicValue = 0 + Math.Abs(pos.Quantity) * openPrice;
                            }

                            nl = -1 * priceModel.TheorPrice(pos.Symbol.ExpirationDate, pos.Symbol.StrikePrice,
                                              pos.Symbol.OptionType, calculatedPrice, iv, interestRate,
                                              timeShift) * Math.Abs(pos.Quantity) +
                                 Math.Abs(pos.Quantity) * openPrice;
                        }
                        else
                        {
                            intristicValue = 0;
                            nl = 0;
                        }
                    }

                    if (pos.Symbol.OptionType == OptionType.Put)
                    {
                        // Long put gains below the strike: strike 100, price 90, qty 1, open 4
                        // gives 10 - 4 = 6; at or above strike it is -4.
                        if (pos.Side == Side.Buy)
                        {
                            if ((calculatedPrice - pos.Symbol.StrikePrice) < 0)
                            {
                                intristicValue = -1 * (calculatedPrice - pos.Symbol.StrikePrice) *
                                                 Math.Abs(pos.Quantity) - Math.Abs(pos.Quantity) * openPrice;
                            }

                            if ((calculatedPrice - pos.Symbol.StrikePrice) >= 0)
                            {
                                intristicValue = 0 - Math.Abs(pos.Quantity) * openPrice;
                            }

                            nl = priceModel.TheorPrice(pos.Symbol.ExpirationDate, pos.Symbol.StrikePrice,
                                     pos.Symbol.OptionType, calculatedPrice, iv, interestRate, timeShift) *
                                 Math.Abs(pos.Quantity) - Math.Abs(pos.Quantity) * openPrice;
                        }
                        else if (pos.Side == Side.Sell)
                        {
                            // Short put: strike 100, price 90, qty 1, open 4 gives -10 + 4 = -6;
                            // at or above strike the full premium of 4 is kept.
                            if ((calculatedPrice - pos.Symbol.StrikePrice) < 0)
                            {
                                intristicValue = (calculatedPrice - pos.Symbol.StrikePrice) * Math.Abs(pos.Quantity) +
                                                 Math.Abs(pos.Quantity) * openPrice;
                            }

                            if ((calculatedPrice - pos.Symbol.StrikePrice) >= 0)
                            {
                                intristicValue = 0 + Math.Abs(pos.Quantity) * openPrice;
                            }

                            nl = -1 * priceModel.TheorPrice(pos.Symbol.ExpirationDate, pos.Symbol.StrikePrice,
                                              pos.Symbol.OptionType, calculatedPrice, iv, interestRate,
                                              timeShift) * Math.Abs(pos.Quantity) +
                                 Math.Abs(pos.Quantity) * openPrice;
                        }
                        else
                        {
                            intristicValue = 0;
                            nl = 0;
                        }
                    }
                }
                else
                {
                    // Non-option positions have linear P/L from the open price, e.g. buying 10 at
                    // 50 with price 55 gives 50. The modelled P/L equals the intrinsic value.
                    if (pos.Side == Side.Buy)
                    {
                        intristicValue = (calculatedPrice - openPrice) * Math.Abs(pos.Quantity);
                    }
                    else if (pos.Side == Side.Sell)
                    {
                        intristicValue = -1 * (calculatedPrice - openPrice) * Math.Abs(pos.Quantity);
                    }
                    else
                    {
                        intristicValue = 0;
                    }

                    nl = intristicValue;
                }

                // Once the time shift reaches the days left, the modelled value collapses to
                // intrinsic. With 3 days left, a what-if shift of 3 or more plots intrinsic only.
                // With shift 0 this happens when CalculateDaysToExpire returns 0 or less.
                if (timeShift >= daysToExpiration)
                {
                    nl = intristicValue;
                }

                result_intrinstric_value += intristicValue;
                result_nl += nl;
            }

            intristicValue = result_intrinstric_value;
            nl = result_nl;
        }

        /// <summary>
        /// Maps a chart type to its line colour; any type outside the six listed uses DeltaColor.
        /// </summary>
        private Color GetRequiredColor(OptionAnalyticsChartType chartType)
        {
            switch (chartType)
            {
                case OptionAnalyticsChartType.PL:
                    return PnLColor;
                case OptionAnalyticsChartType.Delta:
                    return DeltaColor;
                case OptionAnalyticsChartType.Gamma:
                    return GammaColor;
                case OptionAnalyticsChartType.Theta:
                    return ThetaColor;
                case OptionAnalyticsChartType.Vega:
                    return VegaColor;
                case OptionAnalyticsChartType.Rho:
                    return RhoColor;
                default:
                    return DeltaColor;
            }
        }

        /// <summary>
        /// Fills the chart's hover window for calc.Price from a fresh snapshot. A null snapshot or
        /// an empty position list leaves calc as it was.
        /// </summary>
        private void OptionChart_OnCalculateOptionInfoWindow(CalculateOptionInfoWindow calc)
        {
            try
            {
                ChartCalculationsData data = RequestChartCalculationsData?.Invoke();
                if ((data == null) || (data.Positions.Count == 0))
                {
                    return;
                }

                // Greeks at the hovered price with no time or IV shift, formatted to 5 decimals;
                // PnL and intrinsic use 2.
                calc.Delta = CalculateGreeksChartData(data.PricingModel, OptionAnalyticsChartType.Delta, data.Positions, calc.Price, data.InterestRatePercent, data.IVCalculationPriceType).ToString("N5");
                calc.Gamma = CalculateGreeksChartData(data.PricingModel, OptionAnalyticsChartType.Gamma, data.Positions, calc.Price, data.InterestRatePercent, data.IVCalculationPriceType).ToString("N5");
                calc.Theta = CalculateGreeksChartData(data.PricingModel, OptionAnalyticsChartType.Theta, data.Positions, calc.Price, data.InterestRatePercent, data.IVCalculationPriceType).ToString("N5");
                calc.Vega = CalculateGreeksChartData(data.PricingModel, OptionAnalyticsChartType.Vega, data.Positions, calc.Price, data.InterestRatePercent, data.IVCalculationPriceType).ToString("N5");
                calc.Rhoo = CalculateGreeksChartData(data.PricingModel, OptionAnalyticsChartType.Rho, data.Positions, calc.Price, data.InterestRatePercent, data.IVCalculationPriceType).ToString("N5");

                CalculatePnL(data.PricingModel, data.Positions, calc.Price, 0, 0, data.InterestRatePercent, data.IVCalculationPriceType, out double intrinstric, out double pnl);

                calc.Intrinstric = intrinstric.ToString("N2");
                calc.PnL = pnl.ToString("N2");
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// name is a localization key that is translated and then upper-cased. Mode and glyph are
        /// shared by both toolbar buttons, and their Active flag is set from outside the click
        /// handlers.
        /// </summary>
        private ToolBarRendererButtonItem GenerateButton(string name)
        {
            return new ToolBarRendererButtonItem()
            {
                Height = 20,
                TextCorrectionY = -2,
                TextCorrectionX = -2,
                Padding = 5,
                Text = loc._(name).ToUpper(),
                Mode = ToolBarRendererImageButtonItemMode.ActivePressed,
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Glyph = DOT_GLYPH_CODE
            };
        }
    }
}
