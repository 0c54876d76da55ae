using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Draws the horizontal zero line (P/L = 0) across the option analyser's main window.
    /// </summary>
    public class DiagramZeroYRenderer : ChartBaseRenderer
    {
        private readonly Pen pen = new Pen(Color.FromArgb(83, 92, 101), 1);

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!Visible)
                return;
            Rectangle windowRect = window.ClientRectangle;
            int zeroLine = (int)window.PointsConverter.GetScreenY(0);
            if (windowRect.Top <= zeroLine && zeroLine <= windowRect.Bottom)
                gr.DrawLine(pen, windowRect.Left, zeroLine, windowRect.Right, zeroLine);
        }
    }
}
