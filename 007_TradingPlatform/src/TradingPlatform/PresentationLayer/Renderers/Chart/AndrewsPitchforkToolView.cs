/*
 * Draws an Andrews pitchfork from three anchor points. A median line runs from point 0 toward the
 * midpoint of points 1 and 2, and two parallel lines run from points 1 and 2 in the same
 * direction. A plain segment joins points 1 and 2. DrawPitchfork stores the midpoint and direction
 * vector in fields, and IsSelectCheck reuses them, so hit testing follows the geometry of the
 * latest draw. DrawGeneralLines adds guide lines from point 0 to each of the other two points.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using D = TradingPlatform.BusinessLayer.Chart.DrawingType;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

[DrawingToolID("4.1", D.AndrewsPitchfork)]
public class AndrewsPitchforkToolView : ToolView
{
    public override string Title => D.AndrewsPitchfork.GetDescription();
    /// <summary>
    /// Midpoint of points 1 and 2, and the vector from point 0 to it, cached by DrawPitchfork for
    /// IsSelectCheck.
    /// </summary>
    private double _maxMedianX;
    private double _maxMedianY;
    private double _tempX;
    private double _tempY;

    public AndrewsPitchforkToolView(DataCacheTool tool) : base(tool) { }

    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        // First tests the median and both parallel lines, using the same endpoints DrawPitchfork
        // drew.
        if (IsSelectedLineWithRay(new Point(this.screenPoints[0][0], this.screenPoints[0][1]), new Point((int)this._maxMedianX, (int)this._maxMedianY), screenRect, x, y)
            || IsSelectedLineWithRay(new Point(this.screenPoints[1][0], this.screenPoints[1][1]), new Point(this.screenPoints[1][0] + (int)this._tempX, this.screenPoints[1][1] + (int)this._tempY), screenRect, x, y)
            || IsSelectedLineWithRay(new Point(this.screenPoints[2][0], this.screenPoints[2][1]), new Point(this.screenPoints[2][0] + (int)this._tempX, this.screenPoints[2][1] + (int)this._tempY), screenRect, x, y))
        {
            return true;
        }

        // Then tests the guide lines from point 0 that DrawGeneralLines draws, and finally the
        // segment between points 1 and 2.
        if (IsSelectedLineWithRay(new Point(this.screenPoints[0][0], this.screenPoints[0][1]), new Point(this.screenPoints[1][0], this.screenPoints[1][1]), screenRect, x, y)
            || IsSelectedLineWithRay(new Point(this.screenPoints[0][0], this.screenPoints[0][1]), new Point(this.screenPoints[2][0], this.screenPoints[2][1]), screenRect, x, y))
        {
            return true;
        }

        if (IsSelectedLineWithRay(new Point(this.screenPoints[1][0], this.screenPoints[1][1]), new Point(this.screenPoints[2][0], this.screenPoints[2][1]), screenRect, x, y))
        {
            return true;
        }

        return false;
    }

    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        this.DrawPitchfork(gr, ww, false);

        base.Draw(gr, ww, param);
    }

    private void DrawPitchfork(Graphics gr, ChartWindow ww, bool select)
    {
        var drawingLine = this.dataCacheTool;
        Pen pen = drawingLine.Pen;
        Pen penRay = drawingLine.PenRay;
        DrawingRayType rayType = drawingLine.RayType;

        // Screen coordinates are integers, so the midpoint is truncated before it is stored.
        // Example: p0=(100,300), p1=(200,100), p2=(200,300) give midpoint (200,200) and vector
        // (100,-100). The tines then run from p1 to (300,0) and from p2 to (300,200).
        this._maxMedianY = (this.screenPoints[2][1] + this.screenPoints[1][1]) / 2;
        this._maxMedianX = (this.screenPoints[2][0] + this.screenPoints[1][0]) / 2;
        this._tempX = this._maxMedianX - this.screenPoints[0][0];
        this._tempY = this._maxMedianY - this.screenPoints[0][1];

        DrawLineWithRay(gr, ww,
            this.screenPoints[0][0],
            this.screenPoints[0][1],
            this._maxMedianX,
            this._maxMedianY,
            rayType,
            pen,
            penRay,
            select, this.dataCacheTool.PenHalo);

        // The tines reuse the median's vector, which keeps them parallel to it and the same length
        // before any ray extension.
        DrawLineWithRay(gr, ww,
            this.screenPoints[1][0],
            this.screenPoints[1][1],
            this.screenPoints[1][0] + this._tempX,
            this.screenPoints[1][1] + this._tempY,
            rayType,
            pen,
            penRay,
            select, this.dataCacheTool.PenHalo);

        DrawLineWithRay(gr, ww,
            this.screenPoints[2][0],
            this.screenPoints[2][1],
            this.screenPoints[2][0] + this._tempX,
            this.screenPoints[2][1] + this._tempY,
            rayType,
            pen,
            penRay,
            select, this.dataCacheTool.PenHalo);

        // The segment between the tines ignores the ray type and the select flag; it is drawn with
        // no ray and no halo pen.
        DrawLineWithRay(gr, ww,
            this.screenPoints[1][0],
            this.screenPoints[1][1],
            this.screenPoints[2][0],
            this.screenPoints[2][1],
            DrawingRayType.NoRay, drawingLine.Pen, null, false, null);
    }

    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        var pen = this.dataCacheTool.Pen;
        // When selection is allowed, the pitchfork is drawn again with select set; the anchor
        // points are drawn in every case.
        if (this.AllowSelection())
        {
            this.DrawPitchfork(gr, ww, true);
        }

        this.DrawAllPoints(gr, ww);
    }

    protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
    {
        // The guide lines from point 0 to points 1 and 2 follow the tool's ray type.
        DrawGeneralLineWithRay(gr, ww, this.screenPoints[0][0], this.screenPoints[0][1], this.screenPoints[1][0], this.screenPoints[1][1], this.dataCacheTool.RayType);
        DrawGeneralLineWithRay(gr, ww, this.screenPoints[0][0], this.screenPoints[0][1], this.screenPoints[2][0], this.screenPoints[2][1], this.dataCacheTool.RayType);
    }
}
