/*
 * Draws a multi-point zigzag or ABC pattern. Each frame it copies the tool's integer screen
 * coordinates into a Point array, puts a ratio label beside the later points, then lets the base
 * view finish drawing. DrawGeneralLines joins consecutive points with segments. The label
 * rectangles made by DrawLabel are kept in the base billetRects array, where other code can
 * hit-test them.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Drawing;
using D = TradingPlatform.BusinessLayer.Chart.DrawingType;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

[DrawingToolID("2.1", D.ABS_ZIG_ZAG)]
[DrawingToolID("2.2", D.ABS_ABC_PATERN)]
public class ABCPaternToolView : ToolView
{
    private Point[] screenPoints1;

    public override string Title => StringTable.AbcPatternTitle();

    public ABCPaternToolView(DataCacheTool tool) : base(tool)
    {
        // Starts with four slots; Draw resizes the array to match screenPoints before using it.
        // BilletsCount 3 matches the three labels DrawLabel can store in billetRects[0..2].
        this.screenPoints1 = new Point[4];
        this.BilletsCount = 3;
    }

    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        // With fewer than two points there is no segment to label.
        if (this.dataCacheTool.PointsInitialized > 1)
        {
            if (this.screenPoints1.Length != this.screenPoints.Length)
            {
                this.screenPoints1 = new Point[this.screenPoints.Length];
            }
            for (int i = 0; i < this.screenPoints.Length; ++i)
            {
                this.screenPoints1[i] = new Point(this.screenPoints[i][0], this.screenPoints[i][1]);
            }
            // Each label's text index is one lower than the point it is drawn beside: the first
            // label sits at point 1, the ratio of leg two to leg one at point 2, and so on.
            string str = this.GetLabelText(StringTable.FirstPointLabel(), 0);
            this.DrawLabel(gr, str, 1);
            str = this.GetLabelText(StringTable.SecondPointLabel(), 1);
            this.DrawLabel(gr, str, 2);
            if (this.dataCacheTool.PointsInitialized > 2)
            {
                str = this.GetLabelText(StringTable.ThirdPointLabel(), 2);
                this.DrawLabel(gr, str, 3);
            }
        }
        base.Draw(gr, ww, param);
    }

    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        this.DrawAllPoints(gr, ww);
    }

    protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
    {
        // Connects point i to point i+1 across the first PointLevel points, so three points give
        // two segments.
        for (var index = 0; index < this.dataCacheTool.PointLevel - 1; ++index)
        {
            var nextIndex = index + 1 < this.dataCacheTool.PointLevel ? index + 1 : 0;
            DrawingHelper.DrawLine(gr, this.dataCacheTool.Pen, this.screenPoints1[index], this.screenPoints1[nextIndex], ww.ClientRectangle);
        }
    }

    private void DrawLabel(Graphics graphics, string text, int index)
    {
        var size = graphics.MeasureString(text, this.dataCacheTool.Font).ToSize();
        // Index 0 has no previous point to compare with, so nothing is drawn for it, although its
        // text is still measured.
        if (index < 1)
        {
            return;
        }

        // Screen Y grows downward. If the previous point is lower on screen, the label goes above
        // this point by its height plus 10 px, otherwise 10 px below; it is centred horizontally
        // on the point.
        var ofsetY = this.screenPoints1[index - 1].Y > this.screenPoints1[index].Y ? -size.Height - 10 : 10;
        var point = new Point(this.screenPoints1[index].X - size.Width / 2, this.screenPoints1[index].Y + ofsetY);
        this.billetRects[index - 1] = this.DrawBilletWithText(graphics, text, this.dataCacheTool.Font, point, Color.Empty);
    }

    private string GetLabelText(string text, int index)
    {
        if (index < 1)
        {
            return text;
        }

        if (index > 2)
        {
            return string.Empty;
        }

        // A flat previous leg would make the divisor zero, so no ratio text is shown.
        if (this.dataCacheTool.Points[index][1] - this.dataCacheTool.Points[index - 1][1] == 0d)
        {
            return string.Empty;
        }

        // Gives the next leg as a percent of the previous leg, using the second coordinate of the
        // data points; e.g. values 100, 110, 105 at index 1 give |105-110| / |110-100| * 100 = 50.
        double percents = Math.Abs(this.dataCacheTool.Points[index + 1][1] - this.dataCacheTool.Points[index][1]) / Math.Abs(this.dataCacheTool.Points[index][1] - this.dataCacheTool.Points[index - 1][1]) * 100;
        return $"{text}{StringTable.RatioSeparator()}{percents.ToString(StringTable.RatioFormat())}{StringTable.RatioSuffix()}";
    }
}
