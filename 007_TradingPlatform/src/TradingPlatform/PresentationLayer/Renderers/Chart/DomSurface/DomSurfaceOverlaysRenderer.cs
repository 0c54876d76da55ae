/*
 * Draws each visible overlay's price history as a line over the chart window, scaled vertically to
 * that overlay's own lowest and highest price within the main series' visible time span. The
 * drawing area is trimmed by fixed margins and by the bar-height share of a visible volume
 * renderer. Main-series screen bars are walked from the right edge leftward, each taking the
 * latest overlay price at or before its time.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.DotNet;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

public class DomSurfaceOverlaysRenderer : ChartBaseRenderer
{
	public override void Draw(Graphics gr, ChartWindow window, 
		ChartWindowsContainerBase windowsContainer, object advParams = null)
	{
		base.Draw(gr, window, windowsContainer, advParams);
		ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams = advParams as ChartRendererDrawingAdvancedParams;
		if (chartRendererDrawingAdvancedParams == null || chartRendererDrawingAdvancedParams.EvnorixChart == null || chartRendererDrawingAdvancedParams.EvnorixChart.MainCashItemSeries == null || chartRendererDrawingAdvancedParams.EvnorixChart.MainCashItemSeries.ChartScreenData == null)
		{
			return;
		}

		Rectangle rectangle = window.ClientRectangle;
		RectangleF clipBounds = gr.ClipBounds;
		try
		{
			gr.SetClip(rectangle);
			// Together with the 60 px height cut this leaves 40 px above and 20 px below.
			rectangle.Y += 40;
			rectangle.Height -= 60;
			DomSurfaceVolumeRenderer domSurfaceVolumeRenderer = window.Renderers.FirstOrDefault((ChartBaseRenderer a) => a is DomSurfaceVolumeRenderer) as DomSurfaceVolumeRenderer;
			if (domSurfaceVolumeRenderer != null && domSurfaceVolumeRenderer.Visible)
			{
				// For example, a height of 400 with BarHeightPMax 25 loses 100 px, keeping the
				// line above the volume bars.
				rectangle.Height -= (int)((double)rectangle.Height * domSurfaceVolumeRenderer.BarHeightPMax / 100.0);
			}

			ChartCashItemSeriesCacheScreenDataStorage chartScreenData = chartRendererDrawingAdvancedParams.EvnorixChart.MainCashItemSeries.ChartScreenData;
			long time = chartScreenData[0].Time;
			long lastX = chartScreenData.Last().Time;
			int num = (int)window.XScale;
			foreach (ChartOverlay overlay in chartRendererDrawingAdvancedParams.EvnorixChart.Overlays)
			{
				if (overlay.MainPriceRenderer.Series == null || !overlay.MainPriceRenderer.Visible)
				{
					continue;
				}

				HistoricalData historicalData = ((ChartCashItemSeries)overlay.MainPriceRenderer.Series).CashItem.historicalData;
				int num2 = rectangle.Right;
				List<Point> list = new List<Point>();
				double num3 = double.MinValue;
				double num4 = double.MaxValue;
				// Scans from the item found for the first visible time until items start after the
				// last visible time; Math.Max keeps the start index from going negative.
				for (int num5 = Math.Max(0, (int)historicalData.GetIndexByTime(time, SeekOriginHistory.Begin)); num5 < historicalData.Count && historicalData[num5, SeekOriginHistory.Begin].TicksLeft <= lastX; num5++)
				{
					double price = ((HistoryItemLast)historicalData[num5, SeekOriginHistory.Begin]).Price;
					num3 = Math.Max(price, num3);
					num4 = Math.Min(price, num4);
				}

				// Pixels per price unit over the visible range; if all prices are equal the
				// scale is zero and the line lies at the bottom.
				double num6 = (num3 == num4) ? 0.0 : (double)rectangle.Height / (num3 - num4);
				int index = historicalData.Count - 1;
				HistoryItemLast historyItemLast = (HistoryItemLast)historicalData[index, SeekOriginHistory.Begin];
				double price2 = historyItemLast.Price;
				for (int num7 = chartScreenData.Count - 1; num7 >= 0; num7--)
				{
					// A hole still uses one XScale step of width but adds no point.
					if (chartScreenData[num7].Hole)
					{
						num2 -= num;
						continue;
					}

					// Steps back until the item starts at or before the bar's time, stopping at
					// index 0.
					while (historyItemLast.TicksLeft > chartScreenData[num7].Time)
					{
						index--;
						historyItemLast = (HistoryItemLast)historicalData[index, SeekOriginHistory.Begin];
						price2 = historyItemLast.Price;
						if (index == 0)
						{
							break;
						}
					}

					// With Bottom 380, min 10, max 20 and Height 300 the scale is 30, so price 15
					// maps to y 230.
					list.Add(new Point(num2, (int)((double)rectangle.Bottom - (price2 - num4) * num6)));
					num2 -= num;
					if (index == 0)
					{
						break;
					}
				}

				// DrawLines needs at least two points.
				if (list.Count > 1)
				{
					gr.DrawLines(overlay.MainPriceRenderer.LineTickLastPen, list.ToArray());
				}
			}
		}
		catch
		{
		}
		finally
		{
			// Runs even when drawing throws, since the empty catch stops exceptions here.
			gr.SetClip(clipBounds);
		}
	}
}
