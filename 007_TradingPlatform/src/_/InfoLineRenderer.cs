/*
 * Draws a measuring ruler on the chart while the right or middle mouse button is held, with a
 * table of metric rows for the dragged span. The mouse handlers record the press point, track the
 * current point, flag a recalculation and capture order parameters at press time. Draw checks the
 * configured activation button and a drag of more than 5 pixels before calling 낿. 낿 recalculates
 * the metrics only when flagged, paints the span, line and label table, and then restores the
 * graphics state. The Settings getter builds the ruler, risk and activation-button items, and the
 * setter reads them back, then rebuilds pens, brushes and the visible-metric array.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace 냣
{
    internal class InfoLineRenderer : ChartBaseRenderer
    {
        #region settings

        /// <summary>
        /// Chooses how MaxRiskAmount is read in CalculateMetrics: Percent treats it as a share of
        /// account balance, Amount passes it on unchanged. The values travel as ints inside
        /// selector items, so their numbers must stay stable.
        /// </summary>
        internal enum RiskUnitMode
        {
            Percent = 0,
            Amount = 1
        }

        /// <summary>
        /// Point.Empty means no press has been recorded yet, and Draw skips drawing in that case.
        /// </summary>
        public Point MouseDownPosition
        {
            get => mouseDownPosition;
            set => mouseDownPosition = value;
        }

        public Point CurrentMousePosition
        {
            get => currentMousePosition;
            set => currentMousePosition = value;
        }

        /// <summary>
        /// These write-only setters change the shared line settings, but linePen is rebuilt from
        /// them only in UpdateDrawingTools, so a change shows after the Settings setter or
        /// ThemeChanged runs.
        /// </summary>
        public Color LineColor
        {
            set => rulerSettings.LineSettings.Color = value;
        }

        public LineStyle LineStyle
        {
            set => rulerSettings.LineSettings.LineStyle = value;
        }

        public int LineWidth
        {
            set => rulerSettings.LineSettings.Width = value;
        }

        /// <summary>
        /// Defaults to 1, which in Percent mode means 1% of the account balance.
        /// </summary>
        internal double MaxRiskAmount
        {
            get => maxRiskAmount;
            set => maxRiskAmount = value;
        }

        internal RiskUnitMode RiskUnit
        {
            get => riskUnit;
            set => riskUnit = value;
        }

        public override bool StoreSettingsManually => true;

        public override IList<SettingItem> Settings
        {
            get
            {
                var ar = rulerSettings.Settings;

                var genSet = new List<SettingItem>();
                {
                    // Sort indexes run consecutively across all metrics, starting at 1, so the
                    // merged list keeps constructor order; metrics with 3 and 2 items get 1–3 and
                    // 4–5.
                    var index = 1;
                    foreach (var z in allMetrics)
                    {
                        var zs = z.Settings;
                        foreach (var s in zs)
                            s.SortIndex = index++;

                        genSet.AddRange(zs);
                    }
                }

                var riskSeparatorGroup = new SettingItemSeparatorGroup(loc._(g.qf.냡냒(), null, g.qf.냡냛()), 200);
                var riskUnitItems = new List<SelectItem> { new(g.qf.냡낧(), (int)RiskUnitMode.Percent), new(g.qf.냡냲(), (int)RiskUnitMode.Amount) };
                ar.Add(new SettingItemSelectorLocalized(g.qf.냡넂(), riskUnitItems.GetItemByValue((int)RiskUnit), riskUnitItems)
                {
                    Text = g.qf.냡냏(),
                    SeparatorGroup = riskSeparatorGroup
                });
                // Maximum starts at 100; the relation to the risk-unit selector lets
                // riskUnitChangeDelegate switch it between 100 and 1000000 when the unit changes.
                ar.Add(new SettingItemDouble(g.qf.냡널(), MaxRiskAmount)
                {
                    Text = loc._(g.qf.냡냢(), null, g.qf.냡냛()),
                    Minimum = 0d,
                    Increment = 1d,
                    Maximum = 100d,
                    Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { g.qf.냡넂(), new List<object>() } }, riskUnitChangeDelegate),
                    SeparatorGroup = riskSeparatorGroup
                });

                // All metric settings are nested as one list under a single item; the setter reads
                // that list back and hands it to every metric.
                ar.Add(new SettingItemBooleanLocalized(g.qf.냡냙(), genSet)
                {
                    SeparatorGroup = riskSeparatorGroup
                });

                // ActivationMouseButton must be Right or Middle, because First below throws when
                // no item matches.
                var activationMouseButtonItems = new List<SelectItem>
                {
                    new(g.qf.냡넅(), (int)NativeMouseButtons.Right)
                    {
                        Text = loc._(g.qf.냡넅(), null, g.qf.냡냛())
                    },
                    new(g.qf.냡냑(), (int)NativeMouseButtons.Middle)
                    {
                        Text = loc._(g.qf.냡냑(), null, g.qf.냡냛())
                    }
                };
                ar.Add(new SettingItemSelectorLocalized(g.qf.냡나(), activationMouseButtonItems.First(IsActivationMouseButton),
                    activationMouseButtonItems, 210)
                {
                    Text = loc._(g.qf.냡넍(), null, g.qf.냡냛())
                });

                return ar;
            }
            // The setter reads max risk twice, by item name in the flat list and then through the
            // SettingsHolder; when both are present, the second value wins.
            set
            {
                rulerSettings.Settings = value;

                var ss = new SettingsHolder(value);
                {
                    if (value.TryGetItemByName(g.qf.냡널(), out var mra))
                        MaxRiskAmount = (double)mra.Value;
                    if (ss.TryGetValue(g.qf.냡냢(), out var sgi1))
                        MaxRiskAmount = (double)sgi1.Value;

                    // Selector values come back as SelectItem objects holding ints, so they are
                    // unboxed to int before the enum cast.
                    if (ss.TryGetValue(g.qf.냡넂(), out var sgi2))
                        RiskUnit = (RiskUnitMode)(int)((SelectItem)sgi2.Value).Value;

                    if (ss.TryGetValue(g.qf.냡냙(), out var sgi3))
                    {
                        if (sgi3.Value is IList<SettingItem> genSets)
                            foreach (var z in allMetrics)
                                z.Settings = genSets;
                    }

                    if (ss.TryGetValue(g.qf.냡나(), out var sgi4))
                        ActivationMouseButton = (NativeMouseButtons)(int)((SelectItem)sgi4.Value).Value;
                }

                // Pens and brushes are rebuilt from the new ruler settings. Then the visible array
                // is refreshed, because the metric settings may have switched Visible flags.
                UpdateDrawingTools();
                UpdateVisibleMetrics();
            }
        }

        #endregion settings

        private NativeMouseButtons activationMouseButton = NativeMouseButtons.Right;

        public NativeMouseButtons ActivationMouseButton
        {
            get => activationMouseButton;
            set => activationMouseButton = value;
        }

        /// <summary>
        /// The order of the metric array sets both the row order in the label table and the
        /// settings sort order; the Visible flags give the default set of rows.
        /// UpdateVisibleMetrics must run here, because 낿 returns early while visibleMetrics is
        /// null.
        /// </summary>
        public InfoLineRenderer(IGetOrderParameters a)
        {
            maxRiskAmount = 1d;
            riskUnit = RiskUnitMode.Percent;

            orderParametersProvider = a;
            rulerSettings = new RulerDefinition();
            allMetrics = new RulerMetric[]
            {
                new BarsCount(rulerSettings) { Visible = true },
                new PriceDeltaDistance(rulerSettings) { Visible = true },
                new PercentRiskDistance(rulerSettings) { Visible = false },
                new TicksRiskDistance(rulerSettings) { Visible = true },
                new TimeRiskDistance(rulerSettings) { Visible = true },
                new PriceRiskDistance(rulerSettings) { Visible = false },
                new Angle(rulerSettings) { Visible = false },

                new MoneyRiskDistance(rulerSettings, MoneyValueMetricMode.SelectedQuantity) { Visible = true },
                new MoneyRiskDistance(rulerSettings, MoneyValueMetricMode.OneLotQuantity) { Visible = true },
                new SizeByRisk(rulerSettings) { Visible = false },

                new 넎.Ticks(rulerSettings) { Visible = false },
                new 넎.Delta(rulerSettings) { Visible = false },
                new 넎.MaxAmountByBalanceRAM(rulerSettings) { Visible = false },

                new 냤.BuyVolume(rulerSettings) { Visible = false },
                new 냤.SellVolume(rulerSettings) { Visible = false },
                new 냤.VolumeAnalysisDelta(rulerSettings) { Visible = false },
                new 냤.DeltaVolumePercent(rulerSettings) { Visible = false },
                new 냤.DeltaTrades(rulerSettings) { Visible = false },
                new 냤.DeltaTradesRate(rulerSettings) { Visible = false },

                new MaxBalanceDangerByRisk(rulerSettings) { Visible = false }
            };
            UpdateVisibleMetrics();
        }

        /// <summary>
        /// Sets the flag so the next call to 낿 recomputes every metric before drawing.
        /// </summary>
        public void 냯()
        {
            needRecalculate = true;
        }

        /// <summary>
        /// Converts the two screen points into bar indices, time ticks and prices, packs them into
        /// one MeasureData, and passes it to every metric. Any failure is logged and the method
        /// returns without rethrowing.
        /// </summary>
        private void CalculateMetrics(Chart a)
        {
            try
            {
                var cis = a?.MainCashItemSeries;
                var ww = a?.MainWindow;
                if (cis == null || ww == null)
                    return;

                // X coordinates map to time ticks and then to bar indices; Y coordinates map to
                // values in the series' data space.
                var fromTicks = (long)ww.PointsConverter.GetDataX(MouseDownPosition.X);
                var toTicks = (long)ww.PointsConverter.GetDataX(CurrentMousePosition.X);
                var indexFrom = (int)cis.FindIntervalExactly(fromTicks, null);
                var indexTo = (int)cis.FindIntervalExactly(toTicks, null);

                var fromPrice = ww.PointsConverter.GetDataY(MouseDownPosition.Y);
                var toPrice = ww.PointsConverter.GetDataY(CurrentMousePosition.Y);

                // Relative and log series hold transformed values, so both prices are reverted to
                // real prices before rounding. Other data types are used as they are.
                switch (cis.settings.DataType)
                {
                    case ChartCashItemSeriesDataType.Relative:
                        fromPrice = cis.settings.relativeDataConverter.Revert(fromPrice);
                        toPrice = cis.settings.relativeDataConverter.Revert(toPrice);
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        fromPrice = cis.settings.logDataConverter.Revert(fromPrice);
                        toPrice = cis.settings.logDataConverter.Revert(toPrice);
                        break;
                }

                // ^^^ need to round price values to tick size if they are not
                var tickSz = a.Model.CurrentSymbolTickSize;
                fromPrice = a.Model.Symbol.RoundPriceToTickSize(fromPrice, tickSz);
                toPrice = a.Model.Symbol.RoundPriceToTickSize(toPrice, tickSz);

                // The difference is rounded again so floating-point noise is dropped; with tick
                // 0.25, 100.25 to 101.00 gives 0.75.
                var priceDelta = a.Model.Symbol.RoundPriceToTickSize(toPrice - fromPrice, tickSz);

                var input = new 너.MeasureData
                {
                    MouseDownPosition = MouseDownPosition,
                    CurrentMousePosition = CurrentMousePosition,

                    Symbol = a.Model.Symbol,
                    Quantity = currentOrderParameters == null ? a.GetOrderParametersObject?.CurrentPlaceOrderParameters()?.Quantity ?? double.NaN : currentOrderParameters.Quantity,

                    TickSize = tickSz,

                    Bars = new Interval<int>(indexFrom, indexTo),
                    TimeTicks = new Interval<long>(fromTicks, toTicks),

                    Prices = new Interval<double>(fromPrice, toPrice),
                    PriceDelta = priceDelta,

                    ValueFormatter = a.FormattedValueProvider,

                    MaxRiskAmount = RiskUnit == RiskUnitMode.Amount
                        ? MaxRiskAmount
                        : a.Account == null
                            ? double.NaN
                            : MaxRiskAmount / 100d * a.Account.Balance,

                    Series = cis,
                };

                // Each metric gets its own try, so one failing metric is logged while the others
                // still receive the input.
                foreach (var z in allMetrics)
                    try
                    {
                        z.낒(input);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// The right button is checked by default, and the middle-button check replaces it when
        /// Middle is configured. An active mouse-trading mode suppresses drawing. Down (100,100)
        /// and current (103,106) draw, because Y differs by 6, which exceeds 5.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow ww, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (advParams is not ChartRendererDrawingAdvancedParams drawingParams)
                return;

            var buttonPressed = drawingParams.EvnorixChart is { MouseRightButtonPressed: true, MouseTradingEnabled: false };
            if (ActivationMouseButton == NativeMouseButtons.Middle)
                buttonPressed = drawingParams.EvnorixChart is { MouseMiddleButtonPressed: true, MouseTradingEnabled: false };

            if (buttonPressed && MouseDownPosition != Point.Empty && drawingParams.Symbol != null)
                if (Math.Abs(MouseDownPosition.X - CurrentMousePosition.X) > 5 || Math.Abs(MouseDownPosition.Y - CurrentMousePosition.Y) > 5)
                    if (isMeasuring)
                        낿(gr, drawingParams, ww);
        }

        /// <summary>
        /// Requires at least one visible metric and two distinct points.
        /// </summary>
        public void 낿(Graphics graphics, ChartRendererDrawingAdvancedParams drawingParams, ChartWindow window)
        {
            if (visibleMetrics == null || visibleMetrics.Length == 0 ||
                MouseDownPosition == CurrentMousePosition)
                return;

            // When the press lies outside the window's client area, drawing goes on only if the
            // current point is inside and the main price series is a ChartCashItemSeries.
            if (!window.ClientRectangle.Contains(MouseDownPosition))
            {
                if (!window.ClientRectangle.Contains(CurrentMousePosition))
                    return;

                if (drawingParams.MainPriceRenderer.Series is not ChartCashItemSeries)
                    return;
            }

            // The flag is cleared before recomputing, so redraws without mouse movement reuse the
            // last metric values.
            if (needRecalculate)
            {
                needRecalculate = false;
                CalculateMetrics(drawingParams.EvnorixChart);
            }

            // Clip and smoothing are saved here and restored in finally, so the shared Graphics is
            // returned unchanged after the early return below or after an exception.
            var oldClip = graphics.ClipBounds;
            var oldSmooth = graphics.SmoothingMode;
            try
            {
                graphics.SetClip(window.ClientRectangle);
                graphics.SmoothingMode = SmoothingMode.AntiAlias;

                // Normalizes the rectangle for any drag direction: a drag from (200,50) to
                // (120,90) gives X 120, Y 50, width 80, height 40.
                var rect1 = new Rectangle(
                    Math.Min(MouseDownPosition.X, CurrentMousePosition.X),
                    Math.Min(MouseDownPosition.Y, CurrentMousePosition.Y),
                    Math.Abs(MouseDownPosition.X - CurrentMousePosition.X),
                    Math.Abs(MouseDownPosition.Y - CurrentMousePosition.Y));

                if (!rulerSettings.BackgroundColor.IsEmpty)
                    graphics.FillRectangle(backgroundBrush, rect1);

                graphics.DrawLine(linePen, MouseDownPosition, CurrentMousePosition);

                // The metric with the longest label text and the metric with the longest value
                // text are measured; on ties, Aggregate keeps the earlier one. The array is
                // non-empty here, so Aggregate cannot throw.
                var maxLabelSize = visibleMetrics.Aggregate((a, b) => a.LabelLength > b.LabelLength ? a : b)?.낿(graphics);
                var maxValueSize = visibleMetrics.Aggregate((a, b) => a.ValueLength > b.ValueLength ? a : b)?.낒(graphics);
                if (maxLabelSize == null || maxValueSize == null)
                    return;

                // The table is placed 5 px below the span rectangle. Its width is the widest label
                // plus a 5 px gap plus the widest value, and its height is one row per visible
                // metric.
                var rowHeight = (int)Math.Max(maxLabelSize.Value.Height, maxValueSize.Value.Height);
                var labelsRect = new Rectangle(rect1.Left, rect1.Bottom + 5, (int)maxLabelSize.Value.Width + 5 + (int)maxValueSize.Value.Width,
                    visibleMetrics.Length * rowHeight);

                // Adjust rectangle if it exceeds the chart window bounds
                if (labelsRect.Bottom > window.ClientRectangle.Bottom)
                    labelsRect.Y = labelsRect.Y - (labelsRect.Bottom - window.ClientRectangle.Bottom);
                // Only the bottom and right edges are checked; the box is shifted up or left by
                // the amount it overflows.
                if (labelsRect.Right > window.ClientRectangle.Right)
                    labelsRect.X = labelsRect.X - (labelsRect.Right - window.ClientRectangle.Right);

                // Labels start 5 px inside the box, and values start after the width of the widest
                // label.
                var labelLeft = labelsRect.X + 5;
                var valueLeft = labelLeft + (int)maxLabelSize.Value.Width;
                var top = labelsRect.Y;

                if (!rulerSettings.LabelsBackgroundColor.IsEmpty)
                    graphics.FillRectangle(labelsBackgroundBrush, labelsRect);

                // Rows stack downward by rowHeight in visibleMetrics order.
                foreach (var z in visibleMetrics)
                {
                    z.낿(graphics, labelsFontBrush, valuesFontBrush, labelLeft, valueLeft, top);
                    top += rowHeight;
                }
            } finally
            {
                graphics.SetClip(oldClip);
                graphics.SmoothingMode = oldSmooth;
            }
        }

        /// <summary>
        /// The ruler settings are updated for the theme before the brushes are rebuilt, so the
        /// brushes pick up the new colors.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            rulerSettings.OnThemeChanged();

            UpdateDrawingTools();
        }

        public override void Localize()
        {
            base.Localize();

            foreach (var z in allMetrics)
                z.Localize();
        }

        private bool IsActivationMouseButton(SelectItem a)
        {
            return (int)a.Value == (int)ActivationMouseButton;
        }

        /// <summary>
        /// Runs when the risk-unit selector changes. It returns false when the dependent item is
        /// not a double setting; otherwise it sets the Maximum to 100 for Percent or 1000000 for
        /// Amount and refreshes the item. The casts assume the changed item is the risk-unit
        /// selector.
        /// </summary>
        private bool riskUnitChangeDelegate(SettingItemRelationParameters args)
        {
            if (args.DependentItem is not SettingItemDouble dependentItem)
                return false;

            var risk = (RiskUnitMode)((SelectItem)((SettingItemSelectorLocalized)args.ChangedItem).Value).Value;
            dependentItem.Maximum = risk == RiskUnitMode.Percent ? 100 : 1000000;
            dependentItem.Update();

            return true;
        }

        /// <summary>
        /// Both right and middle presses start measuring whatever ActivationMouseButton is, and
        /// Draw decides which one is shown. Both points start at the press location, so the drag
        /// distance starts at zero. The order parameters are captured here so the quantity stays
        /// fixed for the whole drag.
        /// </summary>
        public override bool ProcessMouseDown(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if (e.Chart is Chart { MouseTradingEnabled: true })
                return false;

            if (e.Button != NativeMouseButtons.Right && e.Button != NativeMouseButtons.Middle) return base.ProcessMouseDown(e);

            isMeasuring = true;
            MouseDownPosition = e.Location;
            CurrentMousePosition = e.Location;

            currentOrderParameters = orderParametersProvider.CurrentPlaceOrderParameters();
            return false;
        }

        /// <summary>
        /// Outside a measurement, events pass to the base. During one, each move flags a
        /// recalculation and asks for a redraw.
        /// </summary>
        public override bool ProcessMouseMove(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if (!isMeasuring)
                return base.ProcessMouseMove(e);

            CurrentMousePosition = e.Location;
            needRecalculate = true;
            e.NeedRedraw = true;
            return false;
        }

        /// <summary>
        /// Every release ends the measurement and drops the captured parameters. Only a
        /// right-button release after a drag of more than 5 px returns true instead of passing to
        /// the base, so middle releases and short right clicks go to the base handler.
        /// </summary>
        public override bool ProcessMouseUp(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            isMeasuring = false;
            currentOrderParameters = null;
            if (e.Button == NativeMouseButtons.Right)
                if (Math.Abs(MouseDownPosition.X - CurrentMousePosition.X) > 5 || Math.Abs(MouseDownPosition.Y - CurrentMousePosition.Y) > 5)
                {
                    e.NeedRedraw = true;
                    return true;
                }

            return base.ProcessMouseUp(e);
        }

        /// <summary>
        /// The visible array is a snapshot, so it must be rebuilt after any Visible flag changes.
        /// </summary>
        private void UpdateVisibleMetrics()
        {
            visibleMetrics = allMetrics.Where(x => x.Visible).ToArray();
        }

        /// <summary>
        /// Creates new pen and brushes from the current ruler settings; 낿 draws with these.
        /// </summary>
        private void UpdateDrawingTools()
        {
            linePen = Utils.ProcessPen(rulerSettings.LineSettings);
            backgroundBrush = new SolidBrush(rulerSettings.BackgroundColor);
            labelsBackgroundBrush = new SolidBrush(rulerSettings.LabelsBackgroundColor);
            labelsFontBrush = new SolidBrush(rulerSettings.LabelsFontColor);
            valuesFontBrush = new SolidBrush(rulerSettings.ValuesFontColor);
        }

        #region Variables

        /// <summary>
        /// One instance is shared by every metric and by the line and brush settings.
        /// </summary>
        private readonly RulerDefinition rulerSettings;
        private readonly RulerMetric[] allMetrics;

        private Point mouseDownPosition;
        private Point currentMousePosition;

        private double maxRiskAmount;
        private RiskUnitMode riskUnit;

        private readonly IGetOrderParameters orderParametersProvider;
        private OrderRequestParameters currentOrderParameters;

        /// <summary>
        /// Holds the subset of allMetrics drawn by 낿, in constructor order.
        /// </summary>
        private RulerMetric[] visibleMetrics;
        private Pen linePen;
        /// <summary>
        /// True from a right or middle press until any release.
        /// </summary>
        private bool isMeasuring;
        /// <summary>
        /// Set by mouse moves and 냯, and cleared by 낿 just before it recalculates.
        /// </summary>
        private bool needRecalculate;
        private SolidBrush backgroundBrush;
        private SolidBrush labelsBackgroundBrush;
        private SolidBrush labelsFontBrush;
        private SolidBrush valuesFontBrush;

        #endregion Variables
    }
}
