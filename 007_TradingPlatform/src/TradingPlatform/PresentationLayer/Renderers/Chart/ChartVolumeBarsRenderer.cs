/*
 * Draws a volume histogram along the bottom of a chart window, with an optional moving average
 * line of volume and a price pointer for the newest bar's volume. Settings and theme changes set
 * the brushes, pen, font and modes that Draw reads on each paint. Draw walks the cached screen
 * items from right to left, scaling each bar against the largest visible volume. The moving
 * averages live in a dictionary keyed by history index: Update rebuilds it on a background task,
 * and history events only raise a flag that CalculateVmaPoint consumes to refresh the newest
 * entry.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using LineOptions = TradingPlatform.BusinessLayer.LineOptions;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Renders volume bars for the chart's cash item series and keeps the moving average data they
    /// are coloured and overlaid with.
    /// </summary>
    public sealed class ChartVolumeBarsRenderer : ChartBaseRenderer, ICurrentSymbol
    {
        /// <summary>
        /// Stored and exposed through AbbreviateVolumes; the drawing code reads no other member for
        /// it.
        /// </summary>
        private bool abbreviateVolumes;
        private Symbol currentSymbol;
        private bool showVolumeMarker;
        /// <summary>
        /// Selects whether bars, the marker and the moving average use Volume or QuoteAssetVolume.
        /// </summary>
        private PriceType priceType;
        private int volumeHeightPercent;
        private VolumeColoringMode volumeColoringMode;
        private bool isMovingAverageActive;
        private int movingAveragePeriod;
        private ChartCashItemSeriesSettings cashSettings;
        /// <summary>
        /// History whose NewHistoryItem and HistoryItemUpdated events this renderer subscribes to;
        /// it is captured when the series is assigned.
        /// </summary>
        private HistoricalData data;
        /// <summary>
        /// Moving average of the selected volume, keyed by the history index counted from the
        /// oldest item; Draw reads it by each screen item's BaseIntervalIndex.
        /// </summary>
        private Dictionary<int, double> mA;
        /// <summary>
        /// Cancels the running background recalculation; Update and Dispose replace or cancel it.
        /// </summary>
        private CancellationTokenSource cts;
        private SolidBrush upSolidBrush;
        private SolidBrush downSolidBrush;
        private SolidBrush noneSolidBrush;
        private Pen maLinePen;
        private Font valueFont;
        private SolidBrush solidTextBrush;
        private BusinessLayer.Utils.ColorStyleWidth mALine;
        /// <summary>
        /// Set by history events and cleared by CalculateVmaPoint, so each burst of changes
        /// triggers one recomputation of the newest average.
        /// </summary>
        private bool calculateMA;
        /// <summary>
        /// False while recalculateData runs, so history events arriving during a full rebuild do
        /// not request a single-point update.
        /// </summary>
        private bool _loaded;
        /// <summary>
        /// Visibility is kept in the shared cash settings, so it reads false while no settings
        /// object is attached.
        /// </summary>
        public override bool Visible
        {
            get
            {
                return this.cashSettings != null && this.cashSettings.showVolume;
            }
            set
            {
                // Showing the bars resubscribes and starts a full recalculation. Unsubscribing
                // first keeps the handlers from being attached twice when Visible is set to true
                // repeatedly.
                if (this.cashSettings != null)
                    this.cashSettings.showVolume = value;
                if (value)
                {
                    this.Unsubscribe();
                    this.Subscribe();
                    this.Update();
                }
                else
                    this.Unsubscribe();
            }
        }

        public bool AbbreviateVolumes
        {
            get
            {
                return this.abbreviateVolumes;
            }
            set
            {
                this.abbreviateVolumes = value;
            }
        }

        public ChartCashItemSeries EvnorixChartSeries
        {
            get
            {
                return (ChartCashItemSeries)this.Series;
            }
            set
            {
                // Detaches from the previous history before the series is replaced, because data
                // is overwritten below and the old handlers could not be removed afterwards.
                this.Unsubscribe();
                this.Series = (ChartBaseSeries)value;
                // Null when the series, its cash item or its history is missing; Subscribe and
                // Unsubscribe then do nothing.
                this.data = this.EvnorixChartSeries?.CashItem?.historicalData;
                if (!this.Visible)
                    return;
                this.Subscribe();
                this.Update();
            }
        }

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

        internal bool ShowVolumeMarker
        {
            get
            {
                return this.showVolumeMarker;
            }
            private set
            {
                this.showVolumeMarker = value;
            }
        }

        internal int VolumeHeightPercent
        {
            get
            {
                return this.volumeHeightPercent;
            }
            private set
            {
                this.volumeHeightPercent = value;
            }
        }

        internal VolumeColoringMode VolumeColoringMode
        {
            get
            {
                return this.volumeColoringMode;
            }
            private set
            {
                this.volumeColoringMode = value;
            }
        }

        internal bool IsMovingAverageActive
        {
            get
            {
                return this.isMovingAverageActive;
            }
            private set
            {
                this.isMovingAverageActive = value;
            }
        }

        internal int MovingAveragePeriod
        {
            get
            {
                return this.movingAveragePeriod;
            }
            private set
            {
                this.movingAveragePeriod = value;
            }
        }

        internal Color VolumeBarFontColor
        {
            get
            {
                // Reports Color.Empty until ThemeChanged or the settings have created the text
                // brush.
                return this.solidTextBrush?.Color ?? Color.Empty;
            }
            private set
            {
                // Each assignment disposes the previous brush and creates a new one, so callers
                // never hold a stale brush.
                this.solidTextBrush?.Dispose();
                this.solidTextBrush = new SolidBrush(value);
            }
        }

        internal BusinessLayer.Utils.ColorStyleWidth MovingAverageLine
        {
            get
            {
                return this.mALine;
            }
            private set
            {
                // Values are copied into the existing mALine instance rather than replacing it,
                // and the pen is then rebuilt from the copied colour, width and style.
                this.maLinePen?.Dispose();
                this.mALine.ApplyFromClone(value);
                this.maLinePen = new Pen(this.mALine.Color, (float)this.mALine.Width);
                Utils.ProcessPen(this.maLinePen, MovingAverageLine.Style);
            }
        }

        /// <summary>
        /// Defaults are fixed colouring, no moving average, marker shown, a 21-bar period and bars
        /// up to 30% of the window height. Brushes are created later by ThemeChanged.
        /// </summary>
        public ChartVolumeBarsRenderer(ChartCashItemSeriesSettings cashSettings)
        {
            this.cashSettings = cashSettings;
            this.VolumeColoringMode = VolumeColoringMode.Fixed;
            this.IsMovingAverageActive = false;
            this.ShowVolumeMarker = true;
            this.MovingAveragePeriod = 21;
            this.priceType = PriceType.Volume;
            this.VolumeHeightPercent = 30;
            this.mALine = new BusinessLayer.Utils.ColorStyleWidth(Color.Blue, LineStyle.Solid, 1);
            this.mA = new Dictionary<int, double>();
        }

        public override void Dispose()
        {
            // Stops history events first, then cancels any background recalculation before the
            // averages are cleared.
            this.Unsubscribe();
            this.CancelSubscription();
            this.mA.Clear();
            base.Dispose();
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // Brushes, fonts and the MA pen are built from the theme on the first call and rebuilt
            // whenever layouts are being reset.
            if (!Utils.ResetLayouts && this.upSolidBrush != null)
                return;
            // Alpha 50 of 255 makes the bars translucent over the price series. The three brushes
            // use the theme's primary text, buy and sell colours.
            this.upSolidBrush = new SolidBrush(Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.PrimaryTextColor));
            this.downSolidBrush = new SolidBrush(Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.BuyColor));
            this.noneSolidBrush = new SolidBrush(Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.SellColor));
            this.VolumeBarFontColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
            this.valueFont = Resources.Fonts.Regular1125F;
            this.MovingAverageLine = new BusinessLayer.Utils.ColorStyleWidth(Application.Instance.Themes.SelectedTheme.AccentColor, LineStyle.Solid, 1);
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // Nothing is drawn without chart parameters, or for line break and Kagi charts.
            if (!this.Visible)
                return;
            try
            {
                ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams = advParams as ChartRendererDrawingAdvancedParams;
                if (chartRendererDrawingAdvancedParams == null)
                    return;
                if (chartRendererDrawingAdvancedParams.EvnorixChart == null)
                    return;
                ChartDrawingType chartDrawingType = chartRendererDrawingAdvancedParams.EvnorixChart.Model.ChartDrawingType;
                if (chartDrawingType == ChartDrawingType.LinesBreak || chartDrawingType == ChartDrawingType.Kagi)
                    return;
                ChartCashItemSeriesCacheScreenDataStorage chartScreenData = chartRendererDrawingAdvancedParams.EvnorixChart.MainCashItemSeries.ChartScreenData;
                // Scales every bar against the largest visible value. With no history items on
                // screen, Max throws on the empty sequence and the catch below logs it, so the
                // frame draws no volume.
                double maximumVolume = chartScreenData.Where(a => a.HistoryItem != null).Max(a => this.getValue(a));
                if (maximumVolume <= 0)
                    return;
                gr.SetClip(window.ClientRectangle);
                // Example: a 400 px tall window at 30% gives 120 px; with a maximum of 2000, a
                // volume of 500 draws 500 * 120 / 2000 = 30 px.
                float maxBarHeight = window.ClientRectangle.Height * VolumeHeightPercent / 100f;
                float barWidth = (float)window.XScale;
                float barInnerWidth = Math.Max((float)window.XScale - 1, 1);
                // Bars are laid out from the right edge leftwards, one XScale-wide slot per screen
                // item. The last item occupies the slot ending at Right.
                float barX = window.ClientRectangle.Right;
                // Pixels per unit of volume. It places moving average points and the marker on the
                // same vertical scale as the bars.
                double pointersStep = (window.ClientRectangle.Height * VolumeHeightPercent / 100 / maximumVolume);
                List<PointF> maPoints = new List<PointF>();
                for (int i = chartScreenData.Count - 1; i >= 0; i--)
                {
                    ChartCashItemSeriesCacheScreenData chartItem = chartScreenData[i];
                    // The slot is consumed even for items without history, so gaps keep the
                    // remaining bars aligned with their candles.
                    barX -= barWidth;
                    if (chartItem.HistoryItem == null)
                        continue;
                    double volume = getValue(chartItem);
                    float barHeight = (float)(volume * maxBarHeight / maximumVolume);
                    RectangleF drawingRect = new RectangleF
                    {
                        X = barX,
                        Height = barHeight,
                        Y = window.ClientRectangle.Bottom - barHeight,
                        Width = barInnerWidth
                    };
                    ChartCashItemSeriesCacheScreenData prevItem = i - 1 >= 0 ? chartScreenData[i - 1] : null;
                    // The first screen item has no predecessor. double.MinValue makes its volume
                    // count as higher in ByDifference colouring.
                    double prevItemValue = prevItem != null ? this.getValue(prevItem) : double.MinValue;
                    // -1 marks a missing average, and getBrush falls back to the up brush for it.
                    double ma = mA.TryGetValue(chartItem.BaseIntervalIndex, out double mAValue) ? mAValue : -1;
                    var brush = getBrush(chartItem.Open, chartItem.Close, prevItemValue, volume, ma);
                    gr.FillRectangle(brush, drawingRect);
                    drawFormattedVolumeValue(gr, drawingRect, volume, chartRendererDrawingAdvancedParams.formattedValueProvider);
                    if (IsMovingAverageActive && mA.ContainsKey(chartItem.BaseIntervalIndex))
                    {
                        // Points are collected from right to left at each bar's centre, using the
                        // same index lookup as the colouring.
                        maPoints.Add(new PointF
                        {
                            X = barX + barInnerWidth / 2,
                            Y = (float)(window.ClientRectangle.Bottom - mA[chartItem.BaseIntervalIndex] * pointersStep)
                        });
                    }
                }
                if (ShowVolumeMarker)
                {
                    if (data?.Count > 1)
                    {
                        // The marker always describes the newest history item (index 0 from the
                        // end), whether or not it is on screen. It needs at least two items to
                        // compare with the previous one.
                        var hi0 = data[0, SeekOriginHistory.End];
                        double volume = hi0[priceType];
                        double prevVolume = data[1, SeekOriginHistory.End][priceType];
                        // data.Count - 1 is the oldest-first index of the newest item, which is
                        // where CalculateVmaPoint stores its value.
                        double prevMA = mA.ContainsKey(data.Count - 1) ? mA[data.Count - 1] : -1;
                        string volumeText = priceType == PriceType.Volume ? chartRendererDrawingAdvancedParams.formattedValueProvider?.FormatQuantity(volume, chartRendererDrawingAdvancedParams.Symbol, Application.Instance.NeedDisplayQuantityInLots(chartRendererDrawingAdvancedParams.Symbol.SymbolType)) : chartRendererDrawingAdvancedParams.formattedValueProvider?.FormatValue(volume);
                        // The marker's vertical position matches the top of the newest bar on the
                        // volume scale.
                        int y = (int)(window.ClientRectangle.Bottom - (volume * pointersStep));
                        var br = getBrush(hi0[PriceType.Open], hi0[PriceType.Close], prevVolume, volume, prevMA);
                        chartRendererDrawingAdvancedParams.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.Indicator, -1, br, null, volumeText, null, null, null, y, -1));
                    }
                }
                if (!IsMovingAverageActive || maPoints.Count <= 0)
                    return;
                // Antialiasing is enabled only for the average line, and the previous mode is
                // restored after drawing.
                var gr_smoothingMode = gr.SmoothingMode;
                gr.SmoothingMode = SmoothingMode.AntiAlias;
                // Adds a point for the bar just beyond the right edge, if its average exists, so
                // the clipped line runs to the edge instead of stopping at the last visible
                // centre. Inserting at 0 keeps the right-to-left point order.
                var closestIdxRight = chartScreenData[chartScreenData.Count - 1].BaseIntervalIndex;
                if (closestIdxRight != -1 && mA.ContainsKey(closestIdxRight + 1))
                {
                    maPoints.Insert(0, new PointF
                    {
                        X = window.ClientRectangle.Right + barWidth + barInnerWidth / 2,
                        Y = (int)(window.ClientRectangle.Bottom - Math.Abs(mA[closestIdxRight + 1]) * pointersStep),
                    });
                }
                // Adds the matching point one bar beyond the left edge at the end of the list.
                var closestIdxLeft = chartScreenData[0].BaseIntervalIndex;
                if (closestIdxLeft != -1 && mA.ContainsKey(closestIdxLeft - 1))
                {
                    maPoints.Add(new PointF
                    {
                        X = window.ClientRectangle.Left - barWidth + barInnerWidth / 2,
                        Y = (int)(window.ClientRectangle.Bottom - Math.Abs(mA[closestIdxLeft - 1]) * pointersStep),
                    });
                }
                gr.DrawLines(this.maLinePen, maPoints.ToArray());
                gr.SmoothingMode = gr_smoothingMode;
                maPoints.Clear();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Recomputes only the newest average as the plain mean of the last MovingAveragePeriod
        /// values, counted from the end. Example: period 3 with newest volumes 10, 8 and 6 stores 8
        /// at index Count - 1. It does nothing when fewer items than the period exist.
        /// </summary>
        internal void CalculateVmaPoint()
        {
            if (!this.Visible)
                return;
            if (!calculateMA)
                return;
            // The flag is cleared before the length check, so a request made while history is too
            // short is dropped rather than retried.
            calculateMA = false;
            var hd = this.EvnorixChartSeries.CashItem.historicalData;
            if (hd.Count < MovingAveragePeriod)
                return;
            double sum = 0;
            for (int i = 0; i < MovingAveragePeriod; i++)
            {
                sum += hd[i, SeekOriginHistory.End][priceType];
            }
            mA[hd.Count - 1] = sum / MovingAveragePeriod;
        }

        /// <summary>
        /// Writes the formatted volume on or above a bar, and skips it when the provider yields no
        /// text.
        /// </summary>
        private void drawFormattedVolumeValue(Graphics gr, RectangleF rect, double volume, IFormattedValueProvider formattedValueProvider)
        {
            string text = priceType == PriceType.Volume ? formattedValueProvider?.FormatQuantity(volume, this.CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(this.CurrentSymbol.SymbolType)) : formattedValueProvider?.FormatValue(volume);
            if (text == null)
                return;
            SizeF stringSize = gr.MeasureString(text, valueFont);
            // Text needs the bar width plus an 8 px margin, so narrow bars show no labels.
            if (rect.Width - 8 <= stringSize.Width)
                return;
            // Tall bars get the label centred inside. Short bars get it drawn from a point half a
            // text height above the bar's top.
            if (rect.Height - 8 > stringSize.Height)
            {
                gr.DrawString(text, this.valueFont, this.solidTextBrush, rect, Utils.StringFormatCenterCenter);
            }
            else
            {
                gr.DrawString(text, this.valueFont, this.solidTextBrush, rect.X + rect.Width / 2, rect.Y - stringSize.Height / 2, Utils.StringFormatCenterCenter);
            }
        }

        /// <summary>
        /// Returns one of the three theme brushes. Each mode compares a pair of values (open
        /// against close, this volume against the previous one, or volume against its average); a
        /// tie uses the up brush.
        /// </summary>
        private SolidBrush getBrush(double o, double c, double prevVolume, double volume, double ma)
        {
            switch (VolumeColoringMode)
            {
                case VolumeColoringMode.Fixed:
                    return this.upSolidBrush;
                case VolumeColoringMode.ByBar:
                    if (o > c)
                        return noneSolidBrush;
                    if (o < c)
                        return downSolidBrush;
                    return this.upSolidBrush;
                case VolumeColoringMode.ByDifference:
                    if (volume > prevVolume)
                        return downSolidBrush;
                    if (volume < prevVolume)
                        return noneSolidBrush;
                    return this.upSolidBrush;
                case VolumeColoringMode.ByMovingAverage:
                    // -1 means no average is stored for this index, so the bar keeps the neutral
                    // colour.
                    if (ma == -1)
                        return this.upSolidBrush;
                    if (volume > ma)
                        return downSolidBrush;
                    if (volume < ma)
                        return noneSolidBrush;
                    return this.upSolidBrush;
                default:
                    return this.upSolidBrush;
            }
        }

        /// <summary>
        /// Both new and updated history items use the same handler, which only raises the
        /// recalculation flag.
        /// </summary>
        private void Subscribe()
        {
            if (this.data == null)
                return;
            this.data.NewHistoryItem += this.historyItem_change;
            this.data.HistoryItemUpdated += this.historyItem_change;
        }

        private void Unsubscribe()
        {
            if (this.data == null)
                return;
            this.data.NewHistoryItem -= this.historyItem_change;
            this.data.HistoryItemUpdated -= this.historyItem_change;
        }

        /// <summary>
        /// Ignored until the first full recalculation has completed.
        /// </summary>
        private void historyItem_change(object sender, HistoryEventArgs e)
        {
            if (!_loaded)
                return;
            calculateMA = true;
        }

        /// <summary>
        /// Rebuilds every average with a running sum over history read from the oldest item.
        /// Example, period 3 and volumes 4, 6, 8, 10: index 0 holds 4/3, index 1 holds 10/3, index
        /// 2 holds 18/3 = 6, and index 3 subtracts 4 to give 24/3 = 8. Indices before the first
        /// full window hold the partial sum divided by the period. Nothing is computed unless
        /// history is longer than the period.
        /// </summary>
        private void recalculateData(CancellationToken ct)
        {
            _loaded = false;
            HistoricalData hd = this.EvnorixChartSeries?.CashItem?.historicalData;
            if (hd == null)
                return;
            Dictionary<int, double> newMAs = new Dictionary<int, double>();
            double sum = 0;
            if (hd.Count > MovingAveragePeriod)
            {
                for (int i = 0; i < hd.Count; i++)
                {
                    // Cancellation is polled every 100 items to keep the loop cheap.
                    if (i % 100 == 0 && ct.IsCancellationRequested)
                    {
                        break;
                    }
                    sum += hd[i, SeekOriginHistory.Begin][priceType];
                    if (i + 1 >= MovingAveragePeriod)
                    {
                        int subtractIdx = i - MovingAveragePeriod;
                        if (subtractIdx >= 0)
                            sum -= hd[subtractIdx, SeekOriginHistory.Begin][priceType];
                    }
                    newMAs[i] = sum / MovingAveragePeriod;
                }
            }
            // A cancelled run leaves the previous dictionary in place, and the newer run started
            // by Update replaces it.
            _loaded = true;
            if (ct.IsCancellationRequested)
                return;
            // The new dictionary replaces the field by reference after the old one is cleared.
            mA.Clear();
            mA = newMAs;
        }

        /// <summary>
        /// Builds the settings under one group named after this class. Most items are enabled only
        /// while the bars are visible.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var l = base.Settings;
                var dependsOnVisibility = new SettingItemRelationEnability(nameof(Visible), new[] { (object)true });
                // Relation for the moving average items: the Visible value toggles whether they
                // are enabled, and IsMovingAverageActive toggles whether they are shown.
                var dependsOnMa = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
                    {
                        { nameof(Visible), new List<object>() },
                        { nameof(IsMovingAverageActive), new List<object>() },
                    }, dependentItem =>
                    {
                        foreach (var item in dependentItem.RelationValuesByParentItem)
                            if (item.Key.Name == nameof(Visible))
                                dependentItem.DependentItem.Enabled = (bool)item.Key.Value;
                            else if (item.Key.Name == nameof(IsMovingAverageActive))
                                dependentItem.DependentItem.Visible = (bool)item.Key.Value;
                        return true;
                    });
                l.Add(new SettingItemBoolean(nameof(Visible), Visible, 0)
                {
                    SortIndex = 0,
                    Text = loc._("Show volume"),
                });
                l.Add(new SettingItemSelectorLocalized(nameof(priceType), (int)this.priceType, new List<SelectItem>()
                {
                    new SelectItem("Volume", (int) PriceType.Volume),
                    new SelectItem("QuoteAssetVolume", (int) PriceType.QuoteAssetVolume)
                }, 0)
                {
                    Text = loc._("Price type"),
                    SortIndex = 3,
                });
                l.Add(new SettingItemInteger(nameof(VolumeHeightPercent), this.VolumeHeightPercent, 0)
                {
                    SortIndex = 5,
                    Maximum = 100,
                    Minimum = 0,
                    Text = loc._(nameof(VolumeHeightPercent)),
                    Relation = dependsOnVisibility
                });
                var volumeColoringModes = new List<SelectItem>()
                {
                    new SelectItem(nameof(VolumeColoringMode.ByBar), (int)VolumeColoringMode.ByBar) { Text = loc._(nameof(VolumeColoringMode.ByBar)) },
                    new SelectItem(nameof(VolumeColoringMode.ByDifference), (int)VolumeColoringMode.ByDifference) { Text = loc._(nameof(VolumeColoringMode.ByDifference)) },
                    new SelectItem(nameof(VolumeColoringMode.Fixed), (int)VolumeColoringMode.Fixed) { Text = loc._(nameof(VolumeColoringMode.Fixed)) },
                    new SelectItem(nameof(VolumeColoringMode.ByMovingAverage), (int)VolumeColoringMode.ByMovingAverage) { Text = loc._(nameof(VolumeColoringMode.ByMovingAverage)) },
                };
                // The current mode's entry is preselected by matching its integer value.
                l.Add(new SettingItemSelectorLocalized(nameof(VolumeColoringMode), volumeColoringModes.First(isColoringApplicable), volumeColoringModes, 0)
                {
                    SortIndex = 8,
                    Text = loc._(nameof(VolumeColoringMode)),
                    Relation = dependsOnVisibility
                });
                // The up, down and none colours map to upSolidBrush, downSolidBrush and
                // noneSolidBrush, the three brushes getBrush chooses from.
                l.Add(new SettingItemColor(nameof(this.upSolidBrush), upSolidBrush.Color, 9)
                {
                    SortIndex = 9,
                    Text = loc._("Volume bar color (up)"),
                    Relation = dependsOnVisibility
                });
                l.Add(new SettingItemColor(nameof(this.downSolidBrush), downSolidBrush.Color, 10)
                {
                    Text = loc._(nameof(VolumeColoringMode.ByDifference) + " down"),
                    Relation = dependsOnVisibility
                });
                l.Add(new SettingItemColor(nameof(this.noneSolidBrush), noneSolidBrush.Color, 11)
                {
                    Text = loc._(nameof(VolumeColoringMode.ByDifference) + " none"),
                    Relation = dependsOnVisibility
                });
                l.Add(new SettingItemFont(nameof(this.valueFont), valueFont, 12)
                {
                    Text = loc._(nameof(this.valueFont)),
                    Relation = dependsOnVisibility
                });
                l.Add(new SettingItemColor(nameof(this.VolumeBarFontColor), VolumeBarFontColor, 13)
                {
                    Text = loc._(nameof(this.VolumeBarFontColor)),
                    Relation = dependsOnVisibility
                });
                l.Add(new SettingItemBoolean(nameof(ShowVolumeMarker), ShowVolumeMarker, 20)
                {
                    Text = loc._(nameof(ShowVolumeMarker)),
                    Relation = dependsOnVisibility
                });
                l.Add(new SettingItemBoolean(nameof(IsMovingAverageActive), IsMovingAverageActive, 15)
                {
                    Text = loc._("Show MA"),
                    Relation = dependsOnVisibility
                });
                l.Add(new SettingItemLineOptions(nameof(MovingAverageLine), new LineOptions()
                {
                    Color = mALine.Color,
                    LineStyle = mALine.Style,
                    Width = mALine.Width,
                    WithCheckBox = false,
                }, 16)
                {
                    Text = loc._("MA Line"),
                    Relation = dependsOnMa
                });
                l.Add(new SettingItemInteger(nameof(MovingAveragePeriod), MovingAveragePeriod, 17)
                {
                    Minimum = 1,
                    Text = loc._(nameof(MovingAveragePeriod)),
                    Relation = dependsOnMa
                });
                return new List<SettingItem>() {
                    new SettingItemGroup(nameof(ChartVolumeBarsRenderer), l, 0)
                    {
                        // For symbols whose volume type is Quote, the group appears only in
                        // advanced mode.
                        VisibilityMode = CurrentSymbol?.VolumeType != SymbolVolumeType.Quote ? VisibilityMode.Default : VisibilityMode.Advanced
                    }
                };
            }
            set
            {
                // Values are applied in this order: Visible first, which may already start a
                // recalculation with the old period. A changed price type or period then starts
                // another, cancelling the earlier one.
                base.Settings = value;
                var sh = new SettingsHolder(value);
                if (sh.TryGetValue(nameof(ChartVolumeBarsRenderer), out var item))
                {
                    var a = new SettingsHolder((IList<SettingItem>)item.Value);
                    if (a.TryGetValue(nameof(Visible), out item))
                    {
                        this.Visible = (bool)item.Value;
                    }
                    if (a.TryGetValue(nameof(this.priceType), out item))
                    {
                        this.priceType = (PriceType)item.GetValue<int>();
                        this.Update();
                    }
                    if (a.TryGetValue(nameof(this.VolumeHeightPercent), out item))
                    {
                        this.VolumeHeightPercent = (int)item.Value;
                    }
                    // Colours mutate the existing brushes, so ThemeChanged must already have
                    // created them.
                    if (a.TryGetValue(nameof(this.upSolidBrush), out item))
                    {
                        this.upSolidBrush.Color = (Color)item.Value;
                    }
                    if (a.TryGetValue(nameof(this.downSolidBrush), out item))
                    {
                        this.downSolidBrush.Color = (Color)item.Value;
                    }
                    if (a.TryGetValue(nameof(this.noneSolidBrush), out item))
                    {
                        this.noneSolidBrush.Color = (Color)item.Value;
                    }
                    if (a.TryGetValue(nameof(VolumeColoringMode), out item))
                    {
                        this.VolumeColoringMode = (VolumeColoringMode)((SelectItem)item.Value).Value;
                    }
                    if (a.TryGetValue(nameof(ShowVolumeMarker), out item))
                    {
                        this.ShowVolumeMarker = (bool)item.Value;
                    }
                    if (a.TryGetValue(nameof(this.valueFont), out item))
                    {
                        this.valueFont = (Font)item.Value;
                    }
                    if (a.TryGetValue(nameof(this.VolumeBarFontColor), out item))
                    {
                        this.VolumeBarFontColor = (Color)item.Value;
                    }
                    if (a.TryGetValue(nameof(this.IsMovingAverageActive), out item))
                    {
                        this.IsMovingAverageActive = (bool)item.Value;
                    }
                    if (a.TryGetValue(nameof(this.MovingAveragePeriod), out item))
                    {
                        this.MovingAveragePeriod = (int)item.Value;
                        if (this.Visible)
                            this.Update();
                    }
                    if (a.TryGetValue(nameof(this.MovingAverageLine), out item))
                    {
                        LineOptions val = (LineOptions)item.Value;
                        BusinessLayer.Utils.ColorStyleWidth cs = new BusinessLayer.Utils.ColorStyleWidth(val.Color, val.LineStyle, val.Width);
                        // Going through the property rebuilds the pen from the new colour, style
                        // and width.
                        MovingAverageLine = cs;
                    }
                }
            }
        }

        /// <summary>
        /// Any price type other than Volume reads the quote asset volume.
        /// </summary>
        private double getValue(ChartCashItemSeriesCacheScreenData a)
        {
            if (priceType != PriceType.Volume)
                return a.QuoteAssetVolume;
            return a.Volume;
        }

        private bool isColoringApplicable(SelectItem a)
        {
            return (int)a.Value == (int)this.VolumeColoringMode;
        }

        /// <summary>
        /// Cancels any running recalculation, then starts a new one on a background task with a
        /// fresh token.
        /// </summary>
        private void Update()
        {
            this.CancelSubscription();
            var ct = this.cts.Token;
            Task.Factory.StartNew(() => this.recalculateData(ct));
        }

        private void CancelSubscription()
        {
            // The old source is cancelled but not disposed before being replaced, so its task can
            // still observe the cancellation.
            cts?.Cancel();
            cts = new CancellationTokenSource();
        }
    }
}
