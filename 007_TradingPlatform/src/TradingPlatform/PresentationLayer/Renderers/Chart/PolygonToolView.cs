using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// PolygonToolView class as view of displayed tool that can calc some points of polygon and screen it.
/// </summary>
public class PolygonToolView : ToolView
{
	/// <summary>
	/// Array of points.
	/// </summary>
	private Point[] _points;

	/// <summary>
	/// Title of our tools.
	/// </summary>
	public override string Title
	{
		get
		{
			if (dataCacheTool is TriangleDataCacheTool)
			{
				return LangGen.qf.낗냌();
			}
			if (dataCacheTool is PolygonDataCacheTool)
			{
				return LangGen.qf.낗냊();
			}
			return string.Empty;
		}
	}

	/// <summary>
	/// It's default constructor.
	/// </summary>
	/// <param name="tool">Data cache tool.</param>
	public PolygonToolView(DataCacheTool tool)
		: base(tool)
	{
		// Sized from the tool's point count. Draw resizes it if the number of screen points
		// differs.
		_points = new Point[tool.PointLevel];
	}

	/// <summary>
	/// It's primary method. Draws entirely tool view.
	/// </summary>
	/// <param name="gr">
	/// Graphic for drawing. It pointed from terminal scope
	/// </param>
	/// <param name="ww">Pointed some necessary objects for calc.</param>
	/// <param name="param">Parameters for plugin drawing</param>
	public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
	{
		try
		{
			if (_points.Length != screenPoints.Length)
			{
				_points = new Point[screenPoints.Length];
			}
			for (int i = 0; i < screenPoints.Length; i++)
			{
				_points[i] = new Point(screenPoints[i][0], screenPoints[i][1]);
			}
			// Fill is drawn before the outline so the border stays visible over it.
			if ((dataCacheTool as FillableDataCacheTool).fill)
			{
				DrawingHelper.FillPolygon(gr, (dataCacheTool as FillableDataCacheTool).FillBrush, _points, ww.ClientRectangle);
			}
			DrawingHelper.DrawPolygon(gr, dataCacheTool.Pen, _points, ww.ClientRectangle);
			base.Draw(gr, ww, param);
		}
		catch (Exception)
		{
		}
	}

	/// <inheritdoc />
	protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
	{
		try
		{
			if (AllowSelection())
			{
				// Reuses the points from the last Draw, so the highlight matches the outline drawn
				// on screen.
				DrawingHelper.DrawPolygon(gr, dataCacheTool.PenHighlight, _points, ww.ClientRectangle);
			}
			base.DrawSelection(gr, ww, param);
		}
		catch
		{
		}
	}

	/// <summary>
	/// It's method for identify, is point on position (x, y) near to any displayed point.
	/// </summary>
	/// <param name="x">x coordinate.</param>
	/// <param name="y">y coordinate.</param>
	/// <param name="screenRect">Pointed cell of displaying.</param>
	public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
	{
		for (int i = 0; i < screenPoints.Length; i++)
		{
			// The last vertex joins back to the first, so the closing edge can also be hit.
			int num = ((i + 1 < screenPoints.Length) ? (i + 1) : 0);
			// Compares a squared distance with HitTestSize as it stands, so the value acts as a
			// squared pixel tolerance.
			if (ChartMath.CalcDistanceSqrFromPointToSection(screenPoints[i], screenPoints[num], x, y) <= (double)dataCacheTool.HitTestSize)
			{
				return true;
			}
		}
		return false;
	}
}
