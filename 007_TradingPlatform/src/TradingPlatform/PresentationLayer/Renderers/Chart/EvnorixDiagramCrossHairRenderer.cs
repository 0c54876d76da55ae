/*
 * Draws crosshair lines and value plates at the cursor for diagram charts: an X label, a Y label
 * on the side chosen by YPlateDock, and an optional second Y label from OverlayConverter. Format
 * picks a format string per index: 0 for X, 1 for the main Y, and anything else for the overlay.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Localization;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class EvnorixDiagramCrossHairRenderer : ChartCrossHairRenderer
{
	public string xPrecisionStringFormat;

	public string yPrecisionStringFormat;

	public string yOverlayPrecisionStringFormat;

	public bool roundToNearest;

	public DockStyle YPlateDock;

	public IPointsConverter OverlayConverter;

	public EvnorixDiagramCrossHairRenderer(ICrosshairable chart)
		: base(chart)
	{
		// X and Y start with the same four-digit precision format. The overlay format stays null,
		// which double.ToString treats as general formatting.
		xPrecisionStringFormat = (yPrecisionStringFormat = FormatStringGenerator.GetFormatWithPrecision(4, "Ask"));
		YPlateDock = DockStyle.Left;
	}

	private string Format(int yIndex, double value)
	{
		// Only the X label (index 0) uses the series legend formatter, and only when one exists.
		if (Series is IChartLegend chartLegend && chartLegend.Formatter != null && yIndex == 0)
		{
			return chartLegend.Formatter.FormatValue(yIndex, value);
		}
		string format;
		switch (yIndex)
		{
		default:
			format = yOverlayPrecisionStringFormat;
			break;
		case 1:
			format = yPrecisionStringFormat;
			break;
		case 0:
			format = xPrecisionStringFormat;
			break;
		}
		return value.ToString(format);
	}

	public override void Draw(System.Drawing.Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
	{
		if (window == null || !Visible)
		{
			return;
		}
		ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams = (ChartRendererDrawingAdvancedParams)advParams;
		Symbol symbol = chartRendererDrawingAdvancedParams?.Symbol;
		System.Drawing.Rectangle clientRectangle = window.ClientRectangle;
		int x = chartRendererDrawingAdvancedParams.CursorPosition.X;
		int y = chartRendererDrawingAdvancedParams.CursorPosition.Y;
		// Nothing is drawn while the cursor is outside the client area.
		if (!clientRectangle.Contains(x, y))
		{
			return;
		}
		DrawHLine(gr, clientRectangle, y);
		DrawVLine(gr, windowsContainer, clientRectangle, x);
		int barIndexByScreenX = (int)window.PointsConverter.GetBarIndexByScreenX(x);
		string text;
		if (Series is IChartLegendSeries chartLegendSeries)
		{
			// Bar indexes outside 0 to Count - 1 show "[No Data]".
			text = ((barIndexByScreenX >= 0 && barIndexByScreenX < base.Series.Count) ? chartLegendSeries.Formatter.FormatValue(0, chartLegendSeries.GetValue(barIndexByScreenX, 0)) : "[No Data]");
		}
		else
		{
			double num = 0.0;
			if (window.PointsConverter is PointsCoverterI1IsRight)
			{
				// The difference im - i1 times XScale is added to x in pixels, floored at 0: im
				// 110, i1 100 and XScale 4 shift x by 40.
				num = (window.im - window.i1) * window.XScale;
				if (num < 0.0)
				{
					num = 0.0;
				}
			}
			double dataX = window.PointsConverter.GetDataX(x + (int)num);
			// Math.Round rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
			dataX = (roundToNearest ? System.Math.Round(dataX) : dataX);
			text = Format(0, dataX).Trim();
		}
		if (!string.IsNullOrEmpty(text))
		{
			DrawTimePlate(gr, clientRectangle, x, text);
		}
		int height = chart.priceScaleRendererSettings.ScaleFont.Height;
		// The plate is centred on y and is 2 pixels taller than the font: height 14 at y 200 gives
		// top 192 and height 16.
		System.Drawing.Rectangle plateRect = ((YPlateDock == DockStyle.Left) ? new System.Drawing.Rectangle(0, y - height / 2 - 1, clientRectangle.X - 1, height + 2) : new System.Drawing.Rectangle(clientRectangle.X + clientRectangle.Width, y - height / 2 - 1, windowsContainer.Rectangle.Width - clientRectangle.Right, height + 2));
		double dataY = window.PointsConverter.GetDataY(y);
		string formattedY = GetFormattedY(1, dataY, symbol);
		if (!string.IsNullOrEmpty(formattedY))
		{
			DrawPricePlate(gr, clientRectangle, plateRect, 0, formattedY, x);
		}
		if (OverlayConverter != null)
		{
			// The overlay plate always sits on the left, whatever YPlateDock says.
			plateRect = new System.Drawing.Rectangle(0, y - height / 2 - 1, clientRectangle.X - 1, height + 2);
			double dataY2 = OverlayConverter.GetDataY(y);
			string formattedY2 = GetFormattedY(2, dataY2, symbol);
			if (!string.IsNullOrEmpty(formattedY2))
			{
				DrawPricePlate(gr, clientRectangle, plateRect, 0, formattedY2, x);
			}
		}
	}

	protected virtual string GetFormattedY(int index, double dataX, Symbol instrument)
	{
		// Index 1 uses the Y format and index 2 the overlay format.
		dataX = (roundToNearest ? System.Math.Round(dataX) : dataX);
		return Format(index, dataX).Trim();
	}
}
