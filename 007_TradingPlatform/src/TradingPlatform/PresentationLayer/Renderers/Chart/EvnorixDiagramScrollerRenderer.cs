/*
 * Positions a scrollbar from a diagram window's floating X range, and falls back to the base logic
 * when the chart's main window is not a EvnorixChartDiagramWindow. CalcScrollPosition maps the
 * visible range onto the thumb and stores the window's left edge in ScrollPaddingLeft. Calci1
 * reads that offset when mapping a pixel back to X, so CalcScrollPosition must run first. The
 * shift methods return a new right-edge X.
 */
using System.Xml.Serialization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Chart.Objects;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Scripts.Dynamic;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Diagram scroller.
    /// </summary>
    public class EvnorixDiagramScrollerRenderer : ChartScrollerRenderer
    {
        protected int ScrollPaddingLeft;

        EvnorixChartDiagramWindow evnorixDiagramWindow;

        public EvnorixDiagramScrollerRenderer(IScrollableChart chart, IModifierKeys modifierKeys, ChartBaseScaleRendererSettings timeScaleRendererSettings)
            : base(chart, modifierKeys, timeScaleRendererSettings)
        {
            evnorixDiagramWindow = chart.MainWindow as EvnorixChartDiagramWindow;
        }

        protected override bool CalcScrollPosition(ChartWindow window, out int rightX, out int leftX)
        {
            ScrollPaddingLeft = window.ClientRectangle.X;
            if (evnorixDiagramWindow == null)
                return base.CalcScrollPosition(window, out rightX, out leftX);

            // Both bounds at zero count as an empty range: a zero-width thumb and false.
            if (evnorixDiagramWindow.FminFloatX == 0 && evnorixDiagramWindow.FmaxFloatX == 0)
            {
                leftX = rightX = 0;
                return false;
            }

            // Linear map from the total range onto insideRect. With totals 0..100, visible 20..40,
            // insideRect.X 10 and width 200, leftX = 10 + 200*20/100 = 50 and rightX = 90.
            leftX = (int)(this.insideRect.X + this.insideRect.Width * (evnorixDiagramWindow.FminFloatX - evnorixDiagramWindow.FminXTotal) / (evnorixDiagramWindow.FmaxXTotal - evnorixDiagramWindow.FminXTotal));
            rightX = (int)(this.insideRect.X + this.insideRect.Width * (evnorixDiagramWindow.FmaxFloatX - evnorixDiagramWindow.FminXTotal) / (evnorixDiagramWindow.FmaxXTotal - evnorixDiagramWindow.FminXTotal));
            return true;
        }

        protected override double Calci1(int x)
        {
            if (evnorixDiagramWindow == null)
                return base.Calci1(x);

            // Inverse of that map: with ScrollPaddingLeft 10, x = 50 gives 40*100/200 + 0 = 20.
            return (x - ScrollPaddingLeft) * (this.evnorixDiagramWindow.FmaxXTotal - this.evnorixDiagramWindow.FminXTotal) / this.insideRect.Width + evnorixDiagramWindow.FminXTotal;
        }

        protected override double CalcShiftByArrow(bool leftArrowClick)
        {
            if (evnorixDiagramWindow == null)
                return base.CalcShiftByArrow(leftArrowClick);

            // One click moves by a thirtieth of the visible width, so the range 20..40 yields 40 ±
            // 0.667.
            var shift = (evnorixDiagramWindow.FmaxFloatX - evnorixDiagramWindow.FminFloatX) / 30.0;
            return evnorixDiagramWindow.FmaxFloatX + (leftArrowClick ? -shift : shift);
        }

        protected override double CalcShiftByWheelByPercent(int delta, int percent)
        {
            if (evnorixDiagramWindow == null)
               return base.CalcShiftByWheelByPercent(delta, percent);

            // A delta of 120 shifts by one full visible width, so 20..40 yields 60.
            var shift =  (evnorixDiagramWindow.FmaxFloatX - evnorixDiagramWindow.FminFloatX) * delta / 120.0;
            return evnorixDiagramWindow.FmaxFloatX + shift;
        }

        public override bool ProcessMouseWheel(NativeMouseEventArgs e)
        {
            return false;
        }
    }
}
