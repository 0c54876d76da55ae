/*
 * Chart window whose X axis is a continuous value range rather than bar indices. Zooms and pans
 * compute new visible bounds FminFloatX..FmaxFloatX, and ProcessBorder, SetMinMaxX or a refusal
 * keep them inside FminXTotal..FmaxXTotal. CalcXScale then turns the span into pixels per unit.
 * Zooming in is limited to a 64-fold X ratio, and Y ranges to about 70-fold unless forced. Direct
 * Y zooms and pans switch the window to manual scaling, while ResetScales returns to the full X
 * range with automatic Y.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class EvnorixChartDiagramWindow : ChartWindow
    {

        /// <summary>
        /// Минимальное значение по оси X
        /// </summary>
        public double FminFloatX;
        /// <summary>
        /// Максимальное значение по оси X
        /// </summary>
        public double FmaxFloatX;


        /// <summary>
        /// Full X bounds of the data; zooms and pans keep the visible range between them, and both
        /// zoom limits are measured against their span.
        /// </summary>
        public double FminXTotal;
        public double FmaxXTotal;

        public EvnorixChartDiagramWindow(ChartPriceScaleRenderer PriceScaleRenderer, ChartToolRenderer ToolsRenderer) : base(PriceScaleRenderer, null)
        {
        }

        public override void CalcScales()
        {
            CalcXScale();
            base.CalcScales();
        }

        public override void ResetScales(IChartScaler scaler)
        {
            // Without force this fails only when the total span is zero, because the full range
            // has a ratio of 1.
            SetMinMaxX(FminXTotal, FmaxXTotal, false);
            ScaleBehavior = ChartWindowScaleBehavior.Auto;
            // The scaler writes the fitted Y bounds straight into the fields, so the 70-fold check
            // in SetMinMaxScale does not apply.
            if (scaler != null)
                scaler.FindMinMax(out FminFloatY, out FmaxFloatY, this);
            CalculateMinMax();
            CalcScales();
        }

        protected virtual void CalcXScale()
        {
            if (FmaxFloatX == FminFloatX)
            {
                // A zero span would divide by zero, so the scale falls back to 1.
                XScale = 1;
                return;
            }
            // Pixels per X unit: a 500-pixel client width over 0..100 gives 5.
            XScale = ClientRectangle.Width / (FmaxFloatX - FminFloatX);
        }

        void ZoomInternal(out double outFmin, out double outFmax)
        {
            // Trims a quarter of the span from each side, which halves it: 0..100 becomes 25..75.
            // Y shrinks the same way only while scaling is manual, and SetMinMaxScale takes the
            // maximum first.
            double k = (FmaxFloatX - FminFloatX) / 4;
            outFmin = FminFloatX + k;
            outFmax = FmaxFloatX - k;
            if (ScaleBehavior == ChartWindowScaleBehavior.Manual)
            {
                double kY = (FmaxFloatY - FminFloatY) / 4;
                SetMinMaxScale(FmaxFloatY - kY, FminFloatY + kY, null);
            }
        }

        void ZoomOutInternal(out double outFmin, out double outFmax)
        {
            // Adds half the span on each side, which doubles it: 25..75 becomes 0..100.
            // ProcessBorder then pulls the result back inside the total range.
            double k = (FmaxFloatX - FminFloatX) / 2;
            outFmin = FminFloatX - k;
            outFmax = FmaxFloatX + k;
            ProcessBorder(ref outFmin, ref outFmax);

            if (ScaleBehavior == ChartWindowScaleBehavior.Manual)
            {
                double kY = (FmaxFloatY - FminFloatY) / 2;
                SetMinMaxScale(FmaxFloatY + kY, FminFloatY - kY, null);
            }
        }

        public override void ZoomIn(bool b)
        {
            if (!CanZoomIn) return;
            ZoomInternal(out FminFloatX, out FmaxFloatX);
            CalcXScale();
        }

        public override void ZoomOut(bool d)
        {
            if (!CanZoomOut) return;
            ZoomOutInternal(out FminFloatX, out FmaxFloatX);
            CalcXScale();
        }

        public override void ZoomX(double delta)
        {
            // A negative delta narrows the range and a positive one widens it; each direction is
            // checked against its own limit.
            if ((delta < 0 && !CanZoomIn) || (delta > 0 && !CanZoomOut))
                return;
            // A delta of -0.5 on 0..100 gives k = -25, so the range becomes 25..75.
            double k = delta * (FmaxFloatX - FminFloatX) / 2;
            FmaxFloatX += k;
            FminFloatX -= k;
            ProcessBorder(ref FminFloatX, ref FmaxFloatX);
            CalcXScale();
        }

        public override void ZoomY(double delta)
        {
            ScaleBehavior = ChartWindowScaleBehavior.Manual;
            double k = delta * (FmaxFloatY - FminFloatY) / 2;
            SetMinMaxScale(FmaxFloatY + k, FminFloatY - k, null);
        }


        public override void ZoomToCursor(double delta, System.Drawing.Point cursor)
        {
            if ((delta < 0 && !CanZoomIn) || (delta > 0 && !CanZoomOut))
                return;
            ScaleBehavior = ChartWindowScaleBehavior.Manual;
            // Keeps the data point under the cursor at the same screen spot. Its relative place in
            // each range is saved, both ranges are zoomed, and then both are shifted so that this
            // place maps back to the same value. Example: X is 0..100, the cursor is at 20 and
            // delta is -0.5. The fraction is 0.2, the zoom gives 25..75, where that fraction would
            // land on 35, so both bounds move by -15 to 10..60.
            double dataXIn = PointsConverter.GetDataX(cursor.X);
            double dataYIn = PointsConverter.GetDataY(cursor.Y);

            double sizeX = (dataXIn - FminFloatX) / (FmaxFloatX - FminFloatX);
            double sizeY = (dataYIn - FminFloatY) / (FmaxFloatY - FminFloatY);
            ZoomX(delta);
            ZoomY(delta);
            double dataXOut = FminFloatX + (FmaxFloatX - FminFloatX) * sizeX;
            double dataYOut = FminFloatY + (FmaxFloatY - FminFloatY) * sizeY;

            double mvX = dataXIn - dataXOut;
            double mvY = dataYIn - dataYOut;
            FmaxFloatX += mvX;
            FminFloatX += mvX;
            FmaxFloatY += mvY;
            FminFloatY += mvY;
            // Only X is pulled back inside the total range; the Y shift stays as computed.
            ProcessBorder(ref FminFloatX, ref FmaxFloatX);
        }

        public override void ZoomToRectangle(Rectangle rect)
        {
            double fmin_ = PointsConverter.GetDataX(rect.X);
            double fmax_ = PointsConverter.GetDataX(rect.Right);

            // A rectangle too narrow for the 64-fold limit leaves X unchanged, while Y is still
            // applied.
            SetMinMaxX(fmin_, fmax_, false);

            ScaleBehavior = ChartWindowScaleBehavior.Manual;

            double fmax = PointsConverter.GetDataY(rect.Bottom);
            double fmin = PointsConverter.GetDataY(rect.Y);

            SetMinMaxScale(fmin, fmax);
        }

        private void ProcessBorder(ref double min, ref double max)
        {
            double mv = 0;
            // Shifts a range that crosses a total bound back inside and keeps its span where it
            // fits. With totals 0..100, -10..40 becomes 0..50. A range wider than the totals, such
            // as -10..120, ends clamped to 0..100.
            if (min < FminXTotal)
            {
                mv = FminXTotal - min;
                min += mv;
                max = Math.Min(max + mv, FmaxXTotal);
            }
            if (max > FmaxXTotal)
            {
                mv = max - FmaxXTotal;
                max -= mv;
                min = Math.Max(min - mv, FminXTotal);
            }
        }

        public override bool CanZoomIn => ProcessCanZoomIn(FminFloatX, FmaxFloatX);

        public bool ProcessCanZoomIn(double newMinX, double newMaxX)
        {
            if (newMinX == newMaxX) return false;
            // The total span divided by the new span, rounded up, must stay under 64. Over a total
            // span of 100, a width of 2 gives 50 and passes, while 1.5 gives 67 and fails. Equal
            // bounds always fail.
            return Math.Ceiling((FmaxXTotal - FminXTotal) / (newMaxX - newMinX)) < 64;
        }

        public override bool CanZoomOut => FmaxFloatX - FminFloatX < FmaxXTotal - FminXTotal;

        public override void SetMinMaxScale(double newFmaxFloatY, double newFminFloatY, ChartSeriesDataConverter converter = null, bool forceSet = false)
        {
            // Unless forced, this refuses a Y range narrower than about one seventieth of the
            // total Y span; the base always receives a null converter.
            if (!forceSet && (Math.Ceiling((FmaxYTotal - FminYTotal) / (newFmaxFloatY - newFminFloatY)) > 70))
                return;
            base.SetMinMaxScale(newFmaxFloatY, newFminFloatY, null, false);
        }

        public bool SetMinMaxX(double newFminFloatX, double newFmaxFloatX, bool forceSet = false)
        {
            if (!forceSet && !ProcessCanZoomIn(newFminFloatX, newFmaxFloatX))
                return false;

            // Whether forced or not, the bounds are clamped to the total range.
            FminFloatX = Math.Max(newFminFloatX, FminXTotal);
            FmaxFloatX = Math.Min(newFmaxFloatX, FmaxXTotal);
            return true;
        }

        public override bool MoveX(double delta)
        {
            // delta arrives in pixels and is turned into X units; a move that would leave the
            // total range is refused, not clamped.
            delta /= XScale;
            if ((FminFloatX + delta < FminXTotal) || (FmaxFloatX + delta > FmaxXTotal))
            {
                return false;
            }
            if (FminFloatX + delta < FminXTotal)
            {
                delta = FminXTotal - FminFloatX;
            }
            // Forced, because a pure shift keeps the span and needs no zoom-limit check.
            SetMinMaxX(FminFloatX + delta, FmaxFloatX + delta, true);
            return true;
        }

        public override bool MoveY(double delta)
        {
            // Turned from pixels into Y units and forced past the Y range check.
            delta /= YScale;
            ScaleBehavior = ChartWindowScaleBehavior.Manual;
            SetMinMaxScale(FmaxFloatY + delta, FminFloatY + delta, null, true);
            return true;
        }


        public override bool IsContainX(ChartBaseSeries serie, int i)
        {
            // Column 0 of the series holds the X value.
            double x = serie.GetValue(i, 0);
            return FminFloatX <= x && x <= FmaxFloatX;
        }
    }


}
