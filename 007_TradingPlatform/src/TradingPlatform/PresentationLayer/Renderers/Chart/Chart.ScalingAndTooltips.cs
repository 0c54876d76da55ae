/*
 * Keeps the main chart window's vertical scale consistent with its horizontal scale, and carries a
 * set of chart helpers. ValidateCalcScalesForMainWindow first forces square boxes for
 * point-and-figure aggregation, then applies a locked aspect ratio; when the lock is off it
 * records the current ratio for later use. ValidateAutoScaleOnAggregationChanged switches the main
 * window and overlays between Manual and Auto scaling whenever the aggregation name changes. The
 * remaining members compute daily bar dates, decide trading tooltip visibility, copy prices to the
 * clipboard, apply indicator templates and adjust a margin setting's range when its measurement
 * mode changes.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Globalization;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Strategies;
    using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysis;
    using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysis.Extras;
    using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysis.Renderers;
    using TradingPlatform.BusinessLayer.Chart.Settings;
    using TradingPlatform.BusinessLayer.Jsons;

    public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, IChart
    {
        /// <summary>
        /// If the quadratic step finds YScale already correct, the method returns before the lock
        /// or recording steps. If it does adjust, control falls through to the aspect-ratio lock
        /// check.
        /// </summary>
        protected virtual void ValidateCalcScalesForMainWindow()
        {
            if (this.UseQuadraticScaling)
            {
                // Gives a YScale at which one box is as tall as one bar is wide. For example, with
                // XScale 10, box size 3 and tick 0.25, the result is 10 / 0.75 ≈ 13.33, and a 0.75
                // price box then spans 10 pixels.
                double desiredYByXScale = MainWindow.XScale / (this.QuadraticScalingSize * Model.Symbol.TickSize);
                if (this.cashItemSeriesSettings?.DataType == ChartCashItemSeriesDataType.Relative)
                    desiredYByXScale = this.cashItemSeriesSettings.relativeDataConverter.Revert(desiredYByXScale);

                if (this.MainWindow.YScale != desiredYByXScale)
                {
                    // The low bound is first recomputed with the high bound kept fixed. Half of
                    // the difference is then added to both bounds, so the range grows or shrinks
                    // around its old centre. For example, with min 100, max 110, height 200 and a
                    // desired scale of 10, the temporary low is 90 and the fix is 5, giving
                    // 95–115, still centred on 105.
                    double minFloatY_v2 = this.MainWindow.FmaxFloatY - (this.MainWindow.ClientRectangle.Height / desiredYByXScale);
                    double heightFix = (this.MainWindow.FminFloatY - minFloatY_v2) / 2d;
                    this.MainWindow.FminFloatY = minFloatY_v2 + heightFix;
                    this.MainWindow.FmaxFloatY = this.MainWindow.FmaxFloatY + heightFix;

                    // YScale is recomputed from the adjusted bounds, so it matches the visible
                    // range exactly.
                    this.MainWindow.YScale = this.MainWindow.ClientRectangle.Height / (this.MainWindow.FmaxFloatY - this.MainWindow.FminFloatY);
                }
                else
                    return;
            }

            // The lock applies only when a ratio has been recorded; a NaN or default ratio means
            // none has. It also never applies in Manual scaling.
            if (this.LockAspectRatio && this.MainWindow.ScaleBehavior != ChartWindowScaleBehavior.Manual && !this.AspectRatio.IsNanOrDefault())
            {
                var desiredByX = this.AspectRatio * this.MainWindow.XScale;
                if (this.MainWindow.YScale != desiredByX)
                {
                    double fmaxFloatY = this.MainWindow.FmaxFloatY;
                    double minFloatY = this.MainWindow.FminFloatY;
                    double abs = fmaxFloatY - minFloatY;
                    double centerPrice = abs * 0.5 + minFloatY;

                    // Outside AutoCentered mode, a cursor inside the window becomes the anchor, so
                    // the price under the mouse stays at the same height.
                    if (this.MainWindow.ScaleBehavior != ChartWindowScaleBehavior.AutoCentered
                        && this.lastMouseMoveArgs != null
                        && this.MainWindow.ClientRectangle.Contains(this.lastMouseMoveArgs.Location))
                    {
                        centerPrice = this.MainWindow.PointsConverter.GetDataY(this.lastMouseMoveArgs.Y);
                    }

                    double minFloatY_v2 = this.MainWindow.FmaxFloatY - (this.MainWindow.ClientRectangle.Height / desiredByX);
                    // The shift keeps the anchor at the same fraction of the range. For example,
                    // with min 100, max 110, anchor 102 (fraction 0.2), height 200 and a target of
                    // 10, the temporary low is 90 and the shift is 10 × 0.8 = 8. That gives
                    // 98–118, where 102 is still at 0.2.
                    double heightFixed = (this.MainWindow.FminFloatY - minFloatY_v2) * (1d - ((centerPrice - this.MainWindow.FminFloatY) / abs));
                    this.MainWindow.FminFloatY = minFloatY_v2 + heightFixed;
                    this.MainWindow.FmaxFloatY = this.MainWindow.FmaxFloatY + heightFixed;

                    this.MainWindow.YScale = this.MainWindow.ClientRectangle.Height / (this.MainWindow.FmaxFloatY - this.MainWindow.FminFloatY);
                }

                // Returning here keeps the stored ratio from being overwritten while the lock
                // holds.
                return;
            }

            // Recording the ratio on every unlocked pass means a later lock keeps whatever
            // proportion is currently on screen.
            this.AspectRatio = this.MainWindow.YScale / this.MainWindow.XScale;
        }

        private double AspectRatio
        {
            get => this._aspectRatio;
            set => this._aspectRatio = value;
        }

        public void ResetLockAspectRatio()
        {
            // NaN disables the lock branch, so the next validation records a fresh ratio from the
            // current scales.
            this.AspectRatio = double.NaN;
        }

        protected virtual int QuadraticScalingSize
        {
            get
            {
                // Only point-and-figure aggregation has a box size; every other aggregation uses
                // one tick.
                if (Model.Aggregation is HistoryAggregationPointsAndFigures aggregation)
                    return aggregation.BoxSize;
                return 1;
            }
        }

        /// <summary>
        /// A symbol is required because the quadratic step reads its tick size.
        /// </summary>
        protected virtual bool UseQuadraticScaling => this.Model.Aggregation is HistoryAggregationPointsAndFigures && this.Model.Symbol != null;

        public bool AllowLockAspecRatio
        {
            get => this.allowLockAspecRatio;
            set => this.allowLockAspecRatio = value;
        }

        public bool LockAspectRatio
        {
            get => this._lockAspectRatio;
            set => this._lockAspectRatio = value;
        }

        public virtual bool AllowAutoManualScaleSwitcher => this.Model.Aggregation is not HistoryAggregationPointsAndFigures;

        /// <summary>
        /// This runs only when the aggregation name differs from the cached one, so a user's manual
        /// scaling choice survives repeated calls.
        /// </summary>
        protected virtual void ValidateAutoScaleOnAggregationChanged()
        {
            if (this.aggregationName == this.Model?.Aggregation?.Name)
                return;

            if (this.Model?.Aggregation is HistoryAggregationPointsAndFigures)
            {
                // Point-and-figure forces Manual scaling on the main window and on every overlay.
                if (MainWindow.ScaleBehavior != ChartWindowScaleBehavior.Manual)
                    MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Manual;

                foreach (ChartOverlay overlay in this.Overlays)
                    overlay.Window.ScaleBehavior = ChartWindowScaleBehavior.Manual;
            }
            else
            {
                // The main window is reset to Auto only when it was Manual. Overlays are always
                // set to Auto.
                if (MainWindow.ScaleBehavior == ChartWindowScaleBehavior.Manual)
                    MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Auto;

                foreach (ChartOverlay overlay in this.Overlays)
                    overlay.Window.ScaleBehavior = ChartWindowScaleBehavior.Auto;
            }

            this.aggregationName = this.Model?.Aggregation?.Name;
        }

        public VolumeAnalysisRenderersSet VolumeAnalysisRenderersSet { get; set; } = null;

        /// <summary>
        /// A symbol-specific correction handler wins when it returns true. Otherwise the date is
        /// taken from the middle of the bar, with the bar length capped at 24 hours. For example,
        /// if dt is 22:00 and barRightTicks is 20 hours later, the midpoint is 08:00 the next day,
        /// so that day's date is returned.
        /// </summary>
        public DateTime GetCorrectDateForDailyBar(DateTime dt, long barRightTicks)
        {
            if (this.Model.Symbol.HistoryMetadata?.BarTimeCorrectionHandler != null
                && this.Model.Symbol.HistoryMetadata.BarTimeCorrectionHandler(this.Model.Symbol, dt, out DateTime outDt))
            {
                return outDt;
            }

            const long MaximumTimeDiffAccuracyTicks = 864000000000; // 24 hours
            const long HalfCandleDurationTicks = MaximumTimeDiffAccuracyTicks / 2; // 12 hours

            long timeDiffTicks = barRightTicks > dt.Ticks
                ? Math.Min(barRightTicks - dt.Ticks, MaximumTimeDiffAccuracyTicks)
                : MaximumTimeDiffAccuracyTicks; // can't calc visual candle duration reliably here, so using 24 hours instead

            // The tick sum is read as UTC before truncating to midnight.
            return new DateTime(dt.Ticks + timeDiffTicks / 2, System.DateTimeKind.Utc).Date; // middle of the previous daily candle
        }

        private bool ShouldTradingTooltipBeVisible()
        {
            return this.MouseTradingEnabled;
        }

        private bool ShouldShadowTradingTooltipBeVisible()
        {
            return this.NewToolStrategy?.CurrentTool != null;
        }

        /// <summary>
        /// In reduce-only mode, the buy tooltip shows when creating orders is allowed and the sell
        /// tooltip shows when it is blocked.
        /// </summary>
        private bool ShouldReduceOnlyBuyTooltipBeVisible()
        {
            return this.ReduceOnlyMode
                && Core.Instance.RulesManager.IsAllowed(TradingOperation.Create, this.Account, this.Instrument).Status == TradingOperationStatus.Allowed;
        }

        private bool ShouldReduceOnlySellTooltipBeVisible()
        {
            return this.ReduceOnlyMode
                && Core.Instance.RulesManager.IsAllowed(TradingOperation.Create, this.Account, this.Instrument).Status == TradingOperationStatus.Blocked;
        }

        /// <summary>
        /// A tooltip that stays visible for Duration after its condition becomes true, and hides as
        /// soon as the condition turns false. An infinite Duration keeps it visible for as long as
        /// the condition holds. Visibility changes only when UpdateVisibility is called, so callers
        /// must poll it.
        /// </summary>
        protected class TradingTooltip : ILocalizable
        {
            public string Text { get; init; }
            public string LocalizedText { get; private set; }
            public Color? BackgroundColor => this.GetColorFunc?.Invoke();
            public Func<Color> GetColorFunc { get; init; }
            public TimeSpan Duration { get; init; }
            public bool Visible { get; private set; }

            private readonly Func<bool> _isVisibleFunc;
            private DateTime _checkTicksStart;


            public TradingTooltip(Func<bool> isVisibleFunc)
            {
                this._isVisibleFunc = isVisibleFunc;
                this.Duration = TimeSpan.FromSeconds(3);
            }

            public void UpdateVisibility()
            {
                if (this._isVisibleFunc())
                {
                    // The start time is set only when the condition first turns true, so a
                    // condition that stays true does not restart the countdown.
                    if (this._checkTicksStart == default(DateTime))
                        this._checkTicksStart = DateTime.UtcNow;
                }
                else
                {
                    this._checkTicksStart = default(DateTime);
                }

                this.Visible = this._checkTicksStart != default(DateTime)
                    && (this.Duration == Timeout.InfiniteTimeSpan || (DateTime.UtcNow - this._checkTicksStart) < this.Duration);
            }

            public void Localize()
            {
                // Text must be set before this is called, because it is localized directly.
                this.LocalizedText = this.Text.Localized(Strings.ChartSettings);
            }
        }

        private bool ShouldAllowBasisLevel(SelectItem item)
        {
            // Both sides are compared as integers, so the item's boxed int must match the enum's
            // underlying value.
            return (int)item.Value == (int)this.cashItemSeriesSettings.BasisType;
        }

        private void CopyPriceToClipboard(NativeMenuItem menuItem)
        {
            if (!(menuItem.Tag is double))
                return;

            // Menu items whose Tag is not a double are ignored. The current culture's currency
            // group separator is removed from the formatted price before it is handed to the
            // clipboard callback.
            this._copyToClipBoard?.Invoke(this.Instrument.FormatPrice((double)menuItem.Tag).Replace(CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator, string.Empty));
        }

        /// <summary>
        /// Existing indicators are removed first, so the chart ends up with exactly the indicators
        /// from the template.
        /// </summary>
        private void LoadTemplate(IList<SettingItem> settings)
        {
            if (settings == null)
                return;

            var sh = new SettingsHolder(settings);

            if (sh == null)
                return;

            // Clean up
            this.RemoveAllIndicators(true);

            // Restore indicators, signals and tools
            this.AddIndicatorsFromSettings(sh);
        }

        /// <summary>
        /// Unlike LoadTemplate, existing indicators are kept and the template's indicators are
        /// added alongside them.
        /// </summary>
        private void SaveTemplate(IList<SettingItem> settings)
        {
            if (settings == null)
                return;

            var sh = new SettingsHolder(settings);

            if (sh == null)
                return;

            // Restore indicators, signals and tools only
            this.AddIndicatorsFromSettings(sh);
        }

        /// <summary>
        /// Pairs an indicator with the renderer settings to apply once it is restored.
        /// </summary>
        private sealed class IndicatorRestoreItem
        {
            public Indicator Indicator { get; set; }

            public IList<SettingItem> IndicatorRendererParameters { get; set; }
        }

        /// <summary>
        /// A relation registered for a single value; its delegate retunes an integer setting
        /// whenever the margin measurement mode changes.
        /// </summary>
        private class RolloverOptionModeRelation : SettingItemRelation
        {
            public RolloverOptionModeRelation(string relationValue, IList<SelectItem> allowedItems) :
                base(new Dictionary<string, IEnumerable<object>>() { [relationValue] = allowedItems }, null)
            {
                this.RelationDelegate = this.OnRelation;
            }

            private bool OnRelation(SettingItemRelationParameters a)
            {
                // The relation fails unless the changed value is a SelectItem holding an int and
                // the dependent item is an integer setting.
                if (!(a.ChangedItem.Value is SelectItem selectItem) || !(selectItem.Value is int category)
                    || !(a.DependentItem is SettingItemInteger integer))
                    return false;

                var mode = (ChartMarginMeasurement)category;
                var dimension = mode switch
                {
                    ChartMarginMeasurement.Percentage => Strings.Percentage,
                    ChartMarginMeasurement.Bars => "Bars".Localized(Strings.ChartSettings),
                    _ => null
                };

                switch (mode)
                {
                    case ChartMarginMeasurement.Percentage:
                        {
                            integer.Minimum = 0;
                            integer.Maximum = 95;
                            integer.Increment = 1;
                            // When the unit label already matches, the current value is kept.
                            // Otherwise the label is switched, and the value is reset to 1 unless
                            // settings are still being populated.
                            if (integer.Dimension == dimension)
                                return true;
                            integer.Dimension = Strings.Percentage;
                            if (a.IsPopulating == true)
                                return true;
                            integer.Value = 1d;
                        }
                        return true;
                    case ChartMarginMeasurement.Bars:
                        {
                            integer.Minimum = 0;
                            // Bar margins allow 0 to 10000, while percentage margins stop at 95.
                            integer.Maximum = 10000;
                            integer.Increment = 1;
                            if (integer.Dimension == dimension)
                                return true;
                            integer.Dimension = "Bars".Localized(Strings.ChartSettings);
                            if (a.IsPopulating == true)
                                return true;
                            integer.Value = 1d;
                        }
                        return true;
                    default:
                        // Any other mode leaves the dependent setting untouched.
                        return false;
                }
            }
        }
    }
}
