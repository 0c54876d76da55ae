/*
 * Configures the shared side-profile renderer to place the histogram against the chart window's
 * left edge, with labels on the right and values aligned left. DrawProfile replaces the bounds it
 * is given with the client area's left edge and full width before the base class draws.
 * Intersection lines are stretched from each bar's right edge to the end of the drawing area, and
 * line labels end at their anchor point. Visibility changes go through the chart's command
 * processor rather than being applied directly.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

public class ChartLeftProfileRenderer : ChartSideProfileRenderer
{
    public const string RENDERER_NAME = "Left profile";

    protected override string Name => RENDERER_NAME;

    protected override HistogramPosition HistogramPosition => HistogramPosition.Left;

    protected override LabelPosition DefaultLabelPosition => LabelPosition.Right;

    protected override NativeAlignment ValueAlignment => NativeAlignment.Left;

    #region Constructors

    public ChartLeftProfileRenderer(Chart chart)
        : base(chart)
    {
    }

    #endregion

    #region Overrides

    protected override void DrawProfile(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams advancedParams, float X0, float X1)
    {
        X0 = window.ClientRectangle.Left;
        // X1 carries a width here, not a right coordinate, matching what the right-hand renderer
        // passes.
        X1 = window.ClientRectangle.Width;

        base.DrawProfile(gr, window, advancedParams, X0, X1);
    }

    protected override void ProcessIntersectionLine(IntersectionInfo intersectionInfo, ChartWindow window, float x0, float width)
    {
        // The rectangle now starts at the old right edge and runs to x0 + width; for example Right
        // 100, x0 0 and width 800 give X 100 and Width 700.
        intersectionInfo.Rectangle = new RectangleF(intersectionInfo.Rectangle.Right, intersectionInfo.Rectangle.Y, x0 + width - intersectionInfo.Rectangle.Right, intersectionInfo.Rectangle.Height);
    }

    protected override void DrawLineLabel(Graphics gr, Brush brush, string text, Font font, float x, float y)
    {
        var size = gr.MeasureString(text, font);
        // Offsetting by the measured size puts the text's bottom-right corner at (x, y), so the
        // label sits left of and above the anchor.
        gr.DrawString(text, font, brush, x - size.Width, y - size.Height);
    }

    protected override float GetLabelStart(RectangleF rectangle)
    {
        return rectangle.Right;
    }

    internal override void OnVisibleChange(bool isVisible)
    {
        this.chart.CommandProcessor.ExecuteCommand(new Commands.VolumeAnalysis.SetLeftProfileVisibilityChartCommand(this.chart, isVisible));
    }

    #endregion
}
