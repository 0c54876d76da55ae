// Chart centre: the diagram renderers the series charts (SeriesChart, XYAxlesChart, the account
// performance chart) are built on; absent from the repository, written from their callers.
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A series that gives its values, colours and formatter to a legend or a scale.</summary>
    public interface IChartLegendSeries : IChartLegend
    {
        int Count { get; }

        double GetValue(int index, int level);
    }

    /// <summary>Base of the renderers that draw one line (level) of a diagram series.</summary>
    public class DiagramLineRendererBase : ChartDockableRenderer
    {
        protected int lineNumber;

        /// <summary>The series line the renderer draws: its points (GetPoints) read the same line.</summary>
        public int LineNumber
        {
            get => lineNumber;
            set { lineNumber = value; SeriesLineIndex = value; }
        }

        public IChartLegendSeries LegendSeries => Series as IChartLegendSeries;

        /// <summary>Min and max of the renderer's line over the whole series.</summary>
        public override bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            min = double.MaxValue;
            max = double.MinValue;
            if (Series == null || Series.Count == 0)
                return false;
            for (int i = 0; i < Series.Count; i++)
            {
                double value = Series.GetValue(i, lineNumber);
                if (double.IsNaN(value) || double.IsInfinity(value))
                    continue;
                min = Math.Min(min, value);
                max = Math.Max(max, value);
            }
            return min <= max;
        }
    }

    /// <summary>Draws a diagram line as a filled area (the balance change renderers).</summary>
    public class DiagramSolidRenderer : DiagramLineRendererBase
    {
        /// <summary>The brush the area under the line is filled with (the balance-change renderer sets it per piece).</summary>
        protected System.Drawing.Brush solidPriceColorBrush;

        public DiagramSolidRenderer()
        {
            Docking = DockStyle.Fill;
        }

        public DiagramSolidRenderer(int line)
            : this()
        {
            LineNumber = line;
        }
    }

    /// <summary>Draws a diagram line as a polyline (the styled line renderers, the draw-down renderer).</summary>
    public class EvnorixDiagramLineRenderer : DiagramLineRendererBase
    {
        public EvnorixDiagramLineRenderer()
        {
            Docking = DockStyle.Fill;
        }

        public EvnorixDiagramLineRenderer(int line)
            : this()
        {
            LineNumber = line;
        }
    }

    /// <summary>A diagram's axis title: a text docked to a side, drawn at an alignment, rotated on the left side.</summary>
    public class DiagramTitleRenderer : ChartDockableRenderer
    {
        public string Text { get; set; }

        public ContentAlignment Alignment { get; set; }

        public bool UseRotation { get; set; } = true;

        public bool DrawBackground { get; set; } = true;

        public Font Font { get; set; } = new Font(FontFamily.GenericSansSerif, 8f);

        public Color ForeColor { get; set; } = Color.Gray;

        public Color BackColor { get; set; } = Color.Transparent;
    }
}
