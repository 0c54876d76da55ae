/*
 * Draws a per-bar histogram strip along the bottom of a chart window from each visible bar's
 * volume analysis totals, and raises alerts when the newest bar's value crosses user thresholds.
 * The outer renderer finds the largest on-screen value as the height scale and walks bars right to
 * left. A nested renderer, picked by the selected field, sizes, colours and labels each bar, with
 * variants for split positive/negative volume, signed deltas and plain volume. Timeframe changes
 * rebind the history source, whose events clear fired alerts on each new bar and flag volume
 * updates. ScrollToEnd then checks the alerts against the last bar.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Constants = TradingPlatform.PresentationLayer.Plugins.Constants;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartTimeHistogramRenderer : VolumeAnalysisBaseRenderer
    {
        public const string RENDERER_NAME = "Time histogram";
        /// <summary>
        /// Horizontal gap, in pixels, taken off each bar's slot width so neighbouring bars don't
        /// touch.
        /// </summary>
        private const float BAR_MARGIN = 1.0f;
        /// <summary>
        /// Smallest bar width in pixels, used when the slot minus the margin would be narrower.
        /// </summary>
        private const float DEFAULT_BAR_WIDTh = 1.0f;
        private readonly Chart chart;
        /// <summary>
        /// True when the chart aggregates by time with a base period of a day or more; such charts
        /// skip the current-session filter in Draw.
        /// </summary>
        private bool isDailyChart;
        private readonly TimeHistogramRendererSettings histogramSettings;
        public TimeHistogramRendererSettings HistogramSettings => histogramSettings;

        private bool isChartUpdated;
        /// <summary>
        /// Enabled alerts, rebuilt from the colouring manager whenever the field or the alert
        /// settings change.
        /// </summary>
        private readonly HashSet<AlertSettings> alertItems;
        /// <summary>
        /// Alerts that already fired on the current last bar; cleared when a new history item
        /// arrives so each alert can fire at most once per bar.
        /// </summary>
        private readonly HashSet<AlertSettings> triggeredItems;
        private HistoricalData historicalData;
        internal MaxValueProvider MaxValueProvider => HistogramSettings.MaxValueProvider;

        public override bool StoreSettingsManually => true;

        /// <summary>
        /// Swapping the source first detaches the handlers from the previous history, so events
        /// from a replaced series no longer reach this renderer. Assigning the same instance again
        /// detaches and then reattaches, so handlers are never doubled.
        /// </summary>
        private HistoricalData HistoricalData
        {

            get => historicalData;
            set
            {
                UnsubscribeFromHistoricalData();
                historicalData = value;
                if (value != null)
                {
                    SubscribeToHistoricalData();
                }
            }
        }

        /// <summary>
        /// Starts hidden. Both settings events rebuild the alert list, so a change of field or
        /// alert thresholds takes effect on the next check.
        /// </summary>
        public ChartTimeHistogramRenderer(Chart chart) : base(chart)
        {
            this.chart = chart;

            this.Visible = false;

            this.histogramSettings = new TimeHistogramRendererSettings();
            this.HistogramSettings.FieldChanged += RequestUpdateAlertList;
            this.HistogramSettings.AlertsSettingsChanged += RequestUpdateAlertList;
            this.alertItems = new HashSet<AlertSettings>();
            this.triggeredItems = new HashSet<AlertSettings>();
        }

        /// <summary>
        /// Scales every bar against the largest value among the on-screen items, so the tallest bar
        /// fills the configured share of the window height. For example, HeightPercent 30 in a 400
        /// px window gives a 120 px limit.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!Visible || chart.MainCashItemSeries == null) return;

            var list = chart.MainCashItemSeries.ChartScreenData;
            var maxValue = GetMaxValue(list, HistogramSettings.Field);
            if (maxValue.IsNanOrDefault()) return;

            var barWidth = (float)window.XScale;
            var maxHeight = (float)window.ClientRectangle.Height * (float)HistogramSettings.HeightPercent / 100;

            // Volume-based aggregation is not drawn; a warning is centred in the strip the
            // histogram would have used.
            if (chart.Model.Aggregation is HistoryAggregationVolume)
            {
                var rect = window.ClientRectangle;
                rect.Y = rect.Bottom - (int)maxHeight;
                rect.Height = (int)maxHeight;

                gr.DrawString(loc._("Aggregation not supported"), chart.Font,
                    new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor), rect,
                    Utils.StringFormatCenterCenter);

                return;
            }

            // One nested renderer is created per paint and reused for every bar by resetting
            // HistoryItem and CurrentX.
            var histogramRenderer = HistogramRenderer.Create(window, HistogramSettings);
            histogramRenderer.MaxValue = maxValue;

            // Bars are laid out from the right edge leftward, one XScale per item. With Right 500
            // and XScale 10, the last item is drawn at x 490 and the one before it at 480.
            float currentX = window.ClientRectangle.Right;
            for (var index = list.Count - 1; index >= 0; index--)
            {
                // The slot is taken before any skip check, so items without data or outside the
                // session still leave an empty gap and keep later bars aligned.
                currentX = (float)(currentX - barWidth);

                var historyItem = list[index].HistoryItem;
                if (historyItem?.VolumeAnalysisData == null) continue;

                // On intraday charts, a bar is drawn only when its left or right time falls inside
                // the current session container.
                if (!isDailyChart && chart.CurrentSessionContainer != null && !chart.CurrentSessionContainer.ContainsDate(historyItem.TimeLeft) && !chart.CurrentSessionContainer.ContainsDate(historyItem.TicksRight)) continue;

                histogramRenderer.HistoryItem = historyItem;
                histogramRenderer.CurrentX = currentX;

                histogramRenderer.Draw(gr, chart.Model.Symbol, chart.FormattedValueProvider);
            }

            base.Draw(gr, window, windowsContainer, advParams);
        }

        /// <summary>
        /// Builds a fresh list on each read: the base items, then the height percentage, then the
        /// field-specific items from the histogram settings. Any of those without their own
        /// separator group are placed in the same group as the height item.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                if (settings.GetItemByName(Constants.ENABLE_DISPLAY) is SettingItemBooleanSwitcher enableDisplaySettings)
                {
                    enableDisplaySettings.Text = loc.TranslationPrefix + loc._("Time histogram");
                }

                var enableDisplaySeparator = new SettingItemSeparatorGroup("", 0);

                settings.Add(new SettingItemInteger(Constants.HEIGHT, HistogramSettings.HeightPercent, 0)
                {
                    Text = loc._("Height (%)"),
                    Maximum = 100,
                    Minimum = 0,
                    Increment = 1,
                    SeparatorGroup = enableDisplaySeparator
                });


                var localizedSettings = HistogramSettings.GetLocalizedSettings(SymbolVolumeType);
                foreach (var settingItem in localizedSettings)
                {
                    if (settingItem.SeparatorGroup == null)
                    {
                        settingItem.SeparatorGroup = enableDisplaySeparator;
                    }
                }
                settings.AddRange(localizedSettings);

                return settings;
            }
            // The base applies its own items first. Height is read by name and truncated to an
            // int, and the whole list is then passed to the histogram settings to pick out their
            // own items.
            set
            {
                base.Settings = value;

                var holder = new SettingsHolder(value);
                if (holder.TryGetValue(Constants.HEIGHT, out var heightSettings))
                {
                    HistogramSettings.HeightPercent = (int)heightSettings.Value;
                }

                HistogramSettings.Settings = value;
            }
        }
        /// <summary>
        /// Visibility is changed through the chart's command processor instead of being set here.
        /// </summary>
        internal override void OnVisibleChange(bool value)
        {
            chart.CommandProcessor.ExecuteCommand(new SetTimeHistogramVisibilityChartCommand(chart,value));
        }

        /// <summary>
        /// Scans every screen item that has volume analysis data. For the three delta-close fields,
        /// the absolute value is compared, so a bar of -300 beats one of +200 and the scale covers
        /// both directions. If no item has data, the result stays double.MinValue.
        /// </summary>
        private double GetMaxValue(ChartCashItemSeriesCacheScreenDataStorage list, VolumeAnalysisField field)
        {
            double maxValue = double.MinValue;

            for (int i = 0; i < list.Count; i++)
            {
                if (list[i].volumeAnalysisData != null)
                {
                    var value = GetValue(list[i], field);

                    if (field == VolumeAnalysisField.VolumeBidAskDeltaClose
                            || field == VolumeAnalysisField.AskAggressiveDeltaClose
                            || field == VolumeAnalysisField.BidAggressiveDeltaClose)
                    {
                        value = Math.Abs(value);
                    }

                    maxValue = Math.Max(maxValue, value);
                }
            }

            return maxValue;
        }

        /// <summary>
        /// Plain volume comes from the history item's volume price; every other field comes from
        /// the volume analysis totals, matching what the nested renderers draw.
        /// </summary>
        private double GetValue(ChartCashItemSeriesCacheScreenData cacheScreenData, VolumeAnalysisField field)
        {
            if(field == VolumeAnalysisField.Volume)
            {
                return cacheScreenData.HistoryItem[PriceType.Volume];
            }
            return cacheScreenData.volumeAnalysisData.Total.GetValue(field);
        }

        public override void ThemeChanged(bool applyToTable)
        {
            // The colouring manager is refreshed after the base so its brushes follow the newly
            // selected theme.
            base.ThemeChanged(applyToTable);
            HistogramSettings.ColoringManager?.OnThemeChanged();

        }

        /// <summary>
        /// Recomputes everything that depends on the chart's aggregation: the daily flag, the
        /// max-value provider's session, time zone and history, and the history subscription. The
        /// alert list is then rebuilt. Any exception is logged by message only and not rethrown.
        /// </summary>
        internal void OnTimeframeChanged(bool value)
        {
            try
            {
                if (chart == null)
                    return;
                this.isDailyChart = chart.Model.Aggregation is HistoryAggregationTime historyAggregation && historyAggregation.Period.BasePeriod >= BasePeriod.Day;
                MaxValueProvider.SessionContainer = chart.Model?.SessionsContainer;
                // Falls back to the application's selected time zone when the chart model has
                // none.
                MaxValueProvider.TimeZone = chart.Model?.CurrentTimeZone ?? Core.Instance.TimeUtils.SelectedTimeZone;
                MaxValueProvider.HistoricalData = chart.MainCashItemSeries?.CashItem?.historicalData;
                HistoricalData = chart.MainCashItemSeries?.CashItem?.historicalData;
                RequestUpdateAlertList();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex.Message);
            }
        }

        internal void NewChart()
        {
            MaxValueProvider.NewChart();
        }

        /// <summary>
        /// Does nothing while hidden. Alerts are evaluated only when a volume-analysis update has
        /// arrived since the last call, and the flag is cleared afterwards so the same update is
        /// not checked twice.
        /// </summary>
        internal void ScrollToEnd()
        {
            if (!Visible)
            {
                return;
            }
            MaxValueProvider.ScrollToEnd();
            if (isChartUpdated)
            {
                Calculate();
                isChartUpdated = false;
            }
        }

        private void SubscribeToHistoricalData()
        {
            if(HistoricalData != null)
            {
                HistoricalData.NewHistoryItem += HistoricalData_NewHistoryItem;
                HistoricalData.HistoryItemVolumeAnalysisUpdated += HistoryItemVolumeAnalysisUpdated;
            }
        }

        private void UnsubscribeFromHistoricalData()
        {
            if (HistoricalData != null)
            {
                HistoricalData.NewHistoryItem -= HistoricalData_NewHistoryItem;
                HistoricalData.HistoryItemVolumeAnalysisUpdated -= HistoryItemVolumeAnalysisUpdated;
            }
        }

        /// <summary>
        /// Only records that data changed; the alert check itself waits for the next ScrollToEnd.
        /// </summary>
        private void HistoryItemVolumeAnalysisUpdated()
        {
            isChartUpdated = true;
        }

        /// <summary>
        /// A new bar starts with no fired alerts, so thresholds can trigger again against it.
        /// </summary>
        private void HistoricalData_NewHistoryItem(object sender, HistoryEventArgs args)
        {
            triggeredItems.Clear();
        }

        /// <summary>
        /// Compares the newest history item's total for the selected field against each enabled
        /// alert not yet fired on this bar. A non-negative threshold fires when the value is
        /// non-negative and at least the threshold. A negative threshold fires when the value is at
        /// or below it; for example, -500 fires at -700 but not at -400. A negative value never
        /// fires a non-negative threshold.
        /// </summary>
        private void Calculate()
        {
            if (HistoricalData == null || HistoricalData.Count == 0)
            {
                return;
            }
            // Index 0 counted from the end is the newest item.
            var lastHistoryItem = HistoricalData[0, SeekOriginHistory.End];

            if (lastHistoryItem?.VolumeAnalysisData == null)
            {
                return;
            }

            var lastHistoryItemValue = lastHistoryItem.VolumeAnalysisData.Total.GetValue(HistogramSettings.Field);
            bool isPositiveMaxValueScale = VolumeProfileUtils.IsPositive(HistogramSettings.Field) == FilteringSettingType.Positive;

            foreach (var alert in alertItems)
            {

                if (triggeredItems.Contains(alert))
                {
                    continue;
                }
                var isTriggered = false;
                if (lastHistoryItemValue >= 0 && alert.Value >= 0)
                {
                    isTriggered = lastHistoryItemValue >= alert.Value;
                }
                else if (alert.Value < 0)
                {
                    isTriggered = lastHistoryItemValue <= alert.Value;
                }

                if (isTriggered)
                {
                    // An alert outside its own sessions is skipped without being marked fired, so
                    // it can still fire on a later update of the same bar.
                    if(alert.SessionsContainer != null && !alert.SessionsContainer.ContainsDate(lastHistoryItem.TicksLeft) )
                    {
                        continue;
                    }
                    triggeredItems.Add(alert);

                    // On fields with a positive-only scale, the message says higher or lower by
                    // the sign of the value; other fields always say higher.
                    var maxValue = isPositiveMaxValueScale ? (lastHistoryItemValue >= 0 ? Strings.Higher : Strings.Lower) : Strings.Higher;
                    string msg = $"{Strings.Reached} {VolumeProfileUtils.GetLocalized(HistogramSettings.Field, SymbolVolumeType.Total)}" +
                        $" {Strings.Of} {maxValue} {Strings.Of} {alert.Value}";

                    Core.Instance.Alert(msg,
                        chart.Model.Symbol.Name, chart.Model.Symbol.Connection?.Name,
                        null,
                        Strings.Chart);

                    // A rooted custom sound path is played as given; a relative one is resolved
                    // against the sounds folder.
                    Application.Instance.SendCommand(new ApplicationCommandPlaySound
                    {
                        SoundPath = Path.IsPathRooted(alert.CustomAlertSoundPath) ? alert.CustomAlertSoundPath : Path.Combine(FilesHelper.SoundsFolder, alert.CustomAlertSoundPath)
                    });
                }
            }
        }

        /// <summary>
        /// Keeps only alerts with EnabledAlert set. Fired-alert tracking is left as is.
        /// </summary>
        private void RequestUpdateAlertList()
        {
            alertItems.Clear();
            var settings = HistogramSettings.ColoringManager.GetSettings();
            foreach (var alert in settings)
            {
                if (!alert.EnabledAlert)
                {
                    continue;
                }
                alertItems.Add(alert);
            }
        }

        /// <summary>
        /// Detaches the settings handlers added in the constructor and empties both alert sets.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            HistogramSettings?.FieldChanged -= RequestUpdateAlertList;
            HistogramSettings?.AlertsSettingsChanged -= RequestUpdateAlertList;
            alertItems.Clear();
            triggeredItems.Clear();
        }

        #region Renderers
        /// <summary>
        /// Draws a single bar and its label. Draw fixes the geometry first, then fills the bar,
        /// then draws the text; subclasses change one step at a time. MaxValue, the on-screen
        /// maximum, sets the height, while the brush colour uses the provider's maximum at the
        /// bar's time.
        /// </summary>
        private class HistogramRenderer
        {
            private IHistoryItem historyItem;
            private DateTime timeLeft;
            private double maxValue;
            private float currentX;

            protected readonly ChartWindow Window;
            protected readonly TimeHistogramRendererSettings HistogramSettings;
            /// <summary>
            /// Reused for every bar. Its width is fixed at construction, and X, Y and height are
            /// reset by FillBarRectangle before each draw.
            /// </summary>
            protected RectangleF barRectangle;
            /// <summary>
            /// Centred horizontally and bottom-aligned, so labels sit on the lower edge of their
            /// box.
            /// </summary>
            protected static readonly StringFormat DefaultFormat;

            public IHistoryItem HistoryItem
            {
                get => historyItem;
                set
                {
                    historyItem = value;
                    // TimeLeft is cached from the item when it is assigned, and it keys both the
                    // colour lookups and the provider's maximum.
                    TimeLeft = value.TimeLeft;
                }
            }

            public DateTime TimeLeft
            {
                get => timeLeft;
                private set => timeLeft = value;
            }

            public double MaxValue
            {
                get => maxValue;
                set => maxValue = value;
            }

            public float CurrentX
            {
                get => currentX;
                set => currentX = value;
            }

            /// <summary>
            /// The pixel height a value equal to MaxValue reaches, as a percentage of the window's
            /// client height.
            /// </summary>
            public virtual float MaxHeight => (float)Window.ClientRectangle.Height * (float)HistogramSettings.HeightPercent / 100;

            protected virtual double Value => HistoryItem.VolumeAnalysisData.Total.GetValue(HistogramSettings.Field);

            static HistogramRenderer()
            {
                DefaultFormat = new StringFormat
                {
                    Alignment = StringAlignment.Center,
                    LineAlignment = StringAlignment.Far
                };
            }

            /// <summary>
            /// Width is the slot minus the margin, but at least the default: XScale 10 gives 9 px,
            /// XScale 1.5 gives 1 px.
            /// </summary>
            protected HistogramRenderer(ChartWindow window, TimeHistogramRendererSettings settings)
            {
                Window = window;
                HistogramSettings = settings;
                barRectangle = new RectangleF
                {
                    Width = Math.Max((float)Window.XScale - BAR_MARGIN, DEFAULT_BAR_WIDTh)
                };
            }

            /// <summary>
            /// The three delta-close fields share the signed renderer, split volume gets the
            /// two-colour renderer, and Volume reads the bar's own volume. Any other field uses
            /// this base class.
            /// </summary>
            public static HistogramRenderer Create(ChartWindow window, TimeHistogramRendererSettings settings)
            {
                switch (settings.Field)
                {
                    case VolumeAnalysisField.VolumeNegativeAndPositive:
                        return new NegativeAndPositiveVolumeHistogramRenderer(window, settings)
                        {
                            PositiveField = VolumeAnalysisField.VolumePositive,
                            NegativeField = VolumeAnalysisField.VolumeNegative,
                        };
                    case VolumeAnalysisField.VolumeBidAskDeltaClose:
                        return new DeltaHistogramRenderer(window, settings);
                    case VolumeAnalysisField.AskAggressiveDeltaClose:
                        return new DeltaHistogramRenderer(window, settings);
                    case VolumeAnalysisField.BidAggressiveDeltaClose:
                        return new DeltaHistogramRenderer(window, settings);
                    case VolumeAnalysisField.Volume:
                        return new VolumeHistogram(window, settings);
                }

                return new HistogramRenderer(window, settings);
            }

            public void Draw(Graphics gr, Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {
                FillBarRectangle();

                DrawHistogram(gr, symbol, formattedValueProvider);

                DrawString(gr, symbol, formattedValueProvider);
            }

            /// <summary>
            /// Height is proportional to magnitude and grows up from the window bottom. For
            /// example, value 50, MaxValue 200 and MaxHeight 120 give a 30 px bar with Y at Bottom
            /// - 30.
            /// </summary>
            protected virtual void FillBarRectangle()
            {
                barRectangle.X = CurrentX;

                barRectangle.Height = (float)(Math.Abs(Value) * MaxHeight / MaxValue);
                barRectangle.Y = Window.ClientRectangle.Bottom - barRectangle.Height;
            }

            protected virtual void DrawHistogram(Graphics gr, Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {
                // The colour scale uses the provider's positive-range maximum at this bar's time,
                // or NaN when there is no provider.
                var maxValue = GetMaxValue(HistogramSettings.MaxValueProvider, HistogramSettings.Field, TimeLeft);
                var brush = GetBrush(TimeLeft, Value, HistogramSettings, maxValue);
                gr.FillRectangle(brush, barRectangle);
            }

            protected virtual string GetString(Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {
                return VolumeProfileUtils.GetSymbolVolumeDepth(Value, HistogramSettings.Field, symbol, formattedValueProvider);
            }

            /// <summary>
            /// A label is drawn only when it is narrower than the bar. RectangleF is a struct, so
            /// the enlarged box is a copy and the bar's geometry stays untouched.
            /// </summary>
            protected virtual void DrawString(Graphics gr, string str, SizeF strSize)
            {
                if (!(strSize.Width < barRectangle.Width))
                {
                    return;
                }

                var inflatedBarRectangle = barRectangle;

                // When the text is taller than the bar, the box becomes text-high and its Y is the
                // absolute value of the bar top minus that height, which puts the label above the
                // bar.
                if (strSize.Height > barRectangle.Height)
                {
                    inflatedBarRectangle.Height = strSize.Height;
                    inflatedBarRectangle.Y = Math.Abs(barRectangle.Top - inflatedBarRectangle.Height);
                }

                var maxValue = GetMaxValue(HistogramSettings.MaxValueProvider, HistogramSettings.Field, TimeLeft);
                gr.DrawString(str, HistogramSettings.Font, GetStringBrush(TimeLeft, Value, HistogramSettings, maxValue), inflatedBarRectangle, DefaultFormat);
            }

            protected virtual void DrawString(Graphics gr, Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {
                var str = GetString(symbol, formattedValueProvider);
                var strSize = gr.MeasureString(str, HistogramSettings.Font);

                DrawString(gr, str, strSize);
            }

            protected virtual Brush GetBrush(DateTime timeLeft, double value, TimeHistogramRendererSettings settings, double maxValue)
            {
                return settings.ColoringManager.GetBrush(timeLeft.Ticks, value, maxValue, 0);
            }

            protected virtual Brush GetStringBrush(DateTime timeLeft, double value, TimeHistogramRendererSettings settings, double maxValue)
            {
                return settings.ColoringManager.GetStringBrush(timeLeft.Ticks, value, maxValue, 0);
            }

            protected virtual double GetMaxValue(MaxValueProvider provider, VolumeAnalysisField field, DateTime time)
            {
                return provider?.GetMaxValueInPositiveRange(field, time.Ticks) ?? double.NaN;
            }
        }

        /// <summary>
        /// Splits one bar into a negative part on top and a positive part below, each with its own
        /// colour scale and label. All drawing happens in DrawHistogram, so the label hooks below
        /// are emptied.
        /// </summary>
        private class NegativeAndPositiveVolumeHistogramRenderer : HistogramRenderer
        {
            public VolumeAnalysisField PositiveField { get; set; }
            private double? PositiveValue => HistoryItem?.VolumeAnalysisData?.Total.GetValue(PositiveField);

            public VolumeAnalysisField NegativeField { get; set; }
            private double? NegativeValue => HistoryItem?.VolumeAnalysisData?.Total.GetValue(NegativeField);

            public NegativeAndPositiveVolumeHistogramRenderer(ChartWindow window, TimeHistogramRendererSettings settings) : base(window, settings)
            {

            }

            protected override void DrawHistogram(Graphics gr, Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {
                var positiveValue = PositiveValue;
                var negativeValue = NegativeValue;
                // A struct copy used as a movable label box, while this.barRectangle keeps the
                // bar's real geometry.
                var barRectangle = this.barRectangle;

                // Nothing is drawn unless both totals can be read from the history item.
                if (!positiveValue.HasValue || !negativeValue.HasValue)
                {
                    return;
                }

                // Each part's height follows its share of the sum. With a 90 px bar, positive 200
                // and negative 100, the negative part is 30 px and the positive part 60 px.
                var negativeBarHeight = (float)(barRectangle.Height * (negativeValue.Value / (positiveValue.Value + negativeValue.Value)));
                var positiveBarHeight = barRectangle.Height - negativeBarHeight;

                var isPositiveOutside = false;

                var maxValue = GetMaxValue(HistogramSettings.MaxValueProvider, PositiveField, TimeLeft);
                // The last argument picks which colour set the manager uses: 0 for the positive
                // part, 1 for the negative part.
                var brush = HistogramSettings.ColoringManager.GetBrush(TimeLeft.Ticks, positiveValue.Value, maxValue, 0);
                gr.FillRectangle(brush, barRectangle.X, barRectangle.Y + negativeBarHeight, barRectangle.Width, positiveBarHeight);

                var positiveString = VolumeProfileUtils.GetSymbolVolumeDepth(positiveValue.Value, PositiveField, symbol, formattedValueProvider);
                var positiveStringSize = gr.MeasureString(positiveString, HistogramSettings.Font);

                // The positive label first aims at the bar bottom. If it is taller than the whole
                // bar or the positive part, it is moved above the bar top.
                if (positiveStringSize.Width < barRectangle.Width)
                {
                    barRectangle.Height = positiveStringSize.Height;
                    barRectangle.Y = this.barRectangle.Bottom - barRectangle.Height;

                    if (barRectangle.Height > this.barRectangle.Height || barRectangle.Height > positiveBarHeight)
                    {
                        isPositiveOutside = true;
                        barRectangle.Y = Math.Abs(this.barRectangle.Top - barRectangle.Height);
                    }


                    // A label moved outside the bar gets the string brush for value 0.
                    var value = isPositiveOutside ? 0 : positiveValue.Value;

                    brush = HistogramSettings.ColoringManager.GetStringBrush(TimeLeft.Ticks, value, maxValue, 0);

                    gr.DrawString(positiveString, HistogramSettings.Font, brush, barRectangle, new StringFormat
                    {
                        Alignment = StringAlignment.Center,
                        LineAlignment = StringAlignment.Center
                    });
                }


                var negativeMaxValue = GetMaxValue(HistogramSettings.MaxValueProvider, NegativeField, TimeLeft);
                brush = HistogramSettings.ColoringManager.GetBrush(TimeLeft.Ticks, negativeValue.Value, negativeMaxValue, 1);
                gr.FillRectangle(brush, this.barRectangle.X, this.barRectangle.Y, this.barRectangle.Width, negativeBarHeight);

                var negativeString = VolumeProfileUtils.GetSymbolVolumeDepth(negativeValue.Value, NegativeField, symbol, formattedValueProvider);
                var negativeStringSize = gr.MeasureString(negativeString, HistogramSettings.Font);

                // If the positive label went above the bar, the negative label stacks above it. If
                // it is taller than the negative part, it moves above the bar. Otherwise its
                // bottom sits on the top of the positive part.
                if (negativeStringSize.Width < barRectangle.Width)
                {
                    barRectangle.Height = negativeStringSize.Height;

                    if (isPositiveOutside)
                    {
                        barRectangle.Y = barRectangle.Y - barRectangle.Height;
                    }
                    else
                    {
                        if (barRectangle.Height > negativeBarHeight)
                        {
                            isPositiveOutside = true;
                            barRectangle.Y = Math.Abs(this.barRectangle.Top - barRectangle.Height);
                        }
                        else
                        {
                            barRectangle.Y = Math.Abs(this.barRectangle.Bottom - positiveBarHeight - barRectangle.Height);
                        }
                    }

                    var value = isPositiveOutside ? 0 : negativeValue.Value;

                    brush = HistogramSettings.ColoringManager.GetStringBrush(TimeLeft.Ticks, value, negativeMaxValue, 1);

                    gr.DrawString(negativeString, HistogramSettings.Font, brush, barRectangle, new StringFormat
                    {
                        Alignment = StringAlignment.Center,
                        LineAlignment = StringAlignment.Center
                    });
                }
            }

            /// <summary>
            /// Empty, since the labels for both parts are drawn inside DrawHistogram.
            /// </summary>
            protected override string GetString(Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {
                return string.Empty;
            }

            protected override void DrawString(Graphics gr, Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {

            }
        }

        /// <summary>
        /// Draws signed deltas. In Standard mode, the lower half of the strip is a centre line's
        /// worth of space: positive bars rise above the midpoint and negative ones hang below it.
        /// Otherwise bars grow from the bottom by magnitude.
        /// </summary>
        private class DeltaHistogramRenderer : HistogramRenderer
        {
            /// <summary>
            /// Half the strip, so both directions fit within the configured height.
            /// </summary>
            public override float MaxHeight => base.MaxHeight / 2;

            public DeltaHistogramRenderer(ChartWindow window, TimeHistogramRendererSettings settings) : base(window, settings)
            {
            }

            /// <summary>
            /// With base MaxHeight 120, the half is 60. A positive 30 px bar then gets Y at Bottom
            /// - 90 and ends at the midpoint Bottom - 60, while a negative one starts at Bottom -
            /// 60 and ends at Bottom - 30.
            /// </summary>
            protected override void FillBarRectangle()
            {
                base.FillBarRectangle();

                if (HistogramSettings.DeltaVisualMode == TimeHistogramRendererDeltaVisualMode.Standard)
                {
                    if (Value > 0)
                    {
                        barRectangle.Y = Window.ClientRectangle.Bottom - barRectangle.Height - MaxHeight;
                    }
                    else
                    {
                        barRectangle.Y = Window.ClientRectangle.Bottom - MaxHeight;
                    }

                }
            }

            protected override void DrawHistogram(Graphics gr, Symbol symbol, IFormattedValueProvider formattedValueProvider)
            {
                // Non-negative values are coloured against the provider's positive-range maximum
                // and negative ones against its negative-range maximum.
                var maxValue = Value >= 0 ? HistogramSettings.MaxValueProvider.GetMaxValueInPositiveRange(HistogramSettings.Field, TimeLeft.Ticks) : HistogramSettings.MaxValueProvider.GetMaxValueInNegativeRange(HistogramSettings.Field, TimeLeft.Ticks);
                var brush = GetBrush(TimeLeft, Value, HistogramSettings, maxValue);

                gr.FillRectangle(brush, barRectangle);
            }

            protected override void DrawString(Graphics gr, string str, SizeF strSize)
            {
                if (!(strSize.Width < barRectangle.Width))
                {
                    return;
                }

                var inflatedBarRectangle = barRectangle;

                var value = Value;
                // Positive bars, and every bar in Standard mode, put a too-tall label above the
                // bar top. A negative bar in the other mode gets a text-high box starting at the
                // bar top, which is moved to the bar bottom when the text is taller than the bar.
                if (value > 0 || HistogramSettings.DeltaVisualMode == TimeHistogramRendererDeltaVisualMode.Standard)
                {
                    if (strSize.Height > barRectangle.Height)
                    {
                        inflatedBarRectangle.Height = strSize.Height;
                        inflatedBarRectangle.Y = Math.Abs(barRectangle.Top - inflatedBarRectangle.Height);
                    }
                }
                else
                {
                    inflatedBarRectangle.Height = strSize.Height;
                    if (strSize.Height > barRectangle.Height)
                    {
                        inflatedBarRectangle.Y = Math.Abs(barRectangle.Bottom);
                    }
                }

                var maxValue = Value >= 0 ? HistogramSettings.MaxValueProvider.GetMaxValueInPositiveRange(HistogramSettings.Field, TimeLeft.Ticks) : HistogramSettings.MaxValueProvider.GetMaxValueInNegativeRange(HistogramSettings.Field, TimeLeft.Ticks);
                var stringBrush = GetStringBrush(TimeLeft, value, HistogramSettings, maxValue);

                gr.DrawString(str, HistogramSettings.Font, stringBrush, inflatedBarRectangle, DefaultFormat);
            }
        }

        /// <summary>
        /// Uses the bar's own volume price instead of the volume analysis totals, which is the same
        /// source the outer scale uses for the Volume field.
        /// </summary>
        private class VolumeHistogram : HistogramRenderer
        {
            protected override double Value => HistoryItem[PriceType.Volume];

            public VolumeHistogram(ChartWindow window, TimeHistogramRendererSettings settings) : base(window, settings)
            {
            }
        }

        #endregion

    }
}
