// Account performance: renderers of the account performance chart absent from the repository, written
// from their callers (AccountPerformanceChart's ReturnsRenderer and CroshairLabel).
using System.Drawing;
using System.Drawing.Drawing2D;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Draws one line (LineNumber) of a series chart's series as a polyline through the bars' centres, in the colour the
    /// series gives that line. The returns renderer draws its bars over this base.
    /// </summary>
    public class EvnorixSeriesChartLineRenderer : DiagramLineRendererBase
    {
        public EvnorixSeriesChartLineRenderer()
        {
            Docking = DockStyle.Fill;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            var legendSeries = LegendSeries;
            if (!Visible || legendSeries == null || legendSeries.Count == 0 || window.XScale == 0 || window.YScale == 0)
                return;

            var points = GetPoints(window);
            if (points.Length < 2)
                return;
            float shift = (float)System.Math.Round(window.XScale / 2);
            for (int i = 0; i < points.Length; i++)
                points[i].X += shift;

            gr.SetClip(window.ClientRectangle);
            var smoothing = gr.SmoothingMode;
            gr.SmoothingMode = SmoothingMode.HighQuality;
            try
            {
                using var pen = new Pen(legendSeries.GetColor(LineNumber));
                gr.DrawLines(pen, points);
            }
            finally
            {
                gr.SmoothingMode = smoothing;
                gr.ResetClip();
            }
        }
    }

    /// <summary>
    /// Cross-hair of the cumulative P/L diagram: as the diagram's cross-hair, with a label (LabelText) put before the
    /// value on its Y plate.
    /// </summary>
    public class EvnorixDiagramCumulativePLCrossHairRenderer : EvnorixDiagramCrossHairRenderer
    {
        public string LabelText { get; set; }

        public EvnorixDiagramCumulativePLCrossHairRenderer(ICrosshairable chart)
            : base(chart)
        {
        }

        protected override string GetFormattedY(int index, double dataX, Symbol instrument)
        {
            var text = base.GetFormattedY(index, dataX, instrument);
            return string.IsNullOrEmpty(LabelText) || index != 1 ? text : LabelText + " " + text;
        }
    }
}
