/*
 * Configures the shared side-profile renderer to draw the histogram in a strip at the chart
 * window's right edge, with labels on the left and values aligned right. The strip's width is
 * WidthPercent of the client width. Every item created by the base class is switched to normalize
 * its rectangles to that histogram width. Intersection lines run from the window's left edge
 * toward each bar. Line labels start at their anchor, and visibility changes are sent as chart
 * commands.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

public class ChartRightProfileRenderer : ChartSideProfileRenderer
{
    public const string RENDERER_NAME = "Right profile";

    protected override string Name => RENDERER_NAME;

    protected override HistogramPosition HistogramPosition => HistogramPosition.Right;

    protected override LabelPosition DefaultLabelPosition => LabelPosition.Left;

    protected override NativeAlignment ValueAlignment => NativeAlignment.Right;

    #region Constructors

    public ChartRightProfileRenderer(Chart chart)
        : base(chart)
    {
    }

    protected override void InitializeItems()
    {
        base.InitializeItems();

        foreach (ChartSideProfileRendererItem item in this.Items)
        {
            // Set after base.InitializeItems has filled Items, so every item starts out normalized
            // to the histogram width percent.
            item.ContentSettings.IsRectangleNormalizedToWidthOfHistogramPercent = true;
        }
    }
    #endregion

    #region Overrides

    protected override void DrawProfile(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams advancedParams, float X0, float X1)
    {
        // For example, client width 800 and WidthPercent 25 give 200; with Right at 800, X0
        // becomes 599 and X1 is 200.
        var profileWidth = window.ClientRectangle.Width * this.WidthPercent / 100;

        X0 = window.ClientRectangle.Right - profileWidth - 1;
        X1 = profileWidth;

        base.DrawProfile(gr, window, advancedParams, X0, X1);
    }

    protected override void ProcessIntersectionLine(IntersectionInfo intersectionInfo, ChartWindow window, float x0, float width)
    {
        // The new width is the bar's old Left coordinate, so a bar starting at X 620 gives a
        // rectangle from the client's left edge with width 620.
        intersectionInfo.Rectangle = new RectangleF(window.ClientRectangle.Left, intersectionInfo.Rectangle.Y, intersectionInfo.Rectangle.Left, intersectionInfo.Rectangle.Height);
    }

    protected override void DrawLineLabel(Graphics gr, Brush brush, string text, Font font, float x, float y)
    {
        var size = gr.MeasureString(text, font);
        // Only the height is subtracted, so the text's bottom-left corner sits at the anchor and
        // the label extends right and up from it.
        gr.DrawString(text, font, brush, x, y - size.Height);
    }

    protected override float GetLabelStart(RectangleF rectangle)
    {
        // Labels are anchored at the bar's left edge, the side facing the chart body.
        return rectangle.Left;
    }

    internal override void OnVisibleChange(bool isVisible)
    {
        this.chart.CommandProcessor.ExecuteCommand(new Commands.VolumeAnalysis.SetRightProfileVisibilityChartCommand(this.chart, isVisible));
    }

    #endregion
}
