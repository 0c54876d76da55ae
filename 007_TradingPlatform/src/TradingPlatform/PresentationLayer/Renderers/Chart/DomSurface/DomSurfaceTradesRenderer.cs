/*
 * Draws trade markers for the depth-of-market surface chart, and can also draw a stepped line of
 * last prices. Draw walks the visible screen items from newest (rightmost column) to oldest. It
 * may first rescale marker sizes to the largest visible trade, then draws the last-price line and
 * then one marker per qualifying trade. While drawing markers it hit-tests the cursor and
 * publishes the markers under it through HoveredItems. ThemeChanged builds the theme pens and
 * brushes that Draw uses, and the constructor calls it so they exist before the first draw.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
	public class DomSurfaceTradesRenderer : ChartBaseRenderer
	{
		private readonly DomSurfaceSettings tradesOrderFlowRendererSettings;
		private DomSurfaceHistoricalData historicalData;
		/// <summary>
		/// Replaced as a whole at the end of each successful Draw, so readers never see a
		/// half-built list; after an exception the previous list stays.
		/// </summary>
		private List<DomSurfaceHistoryItem> hoveredItems;
		private readonly DomSurfaceChart TradingPlatformardBarsChart;
		private Pen secondaryBackColorPen;
		private SolidBrush accentBrush;
		private Pen warningColorPen;

		public DomSurfaceSettings TradesOrderFlowRendererSettings => tradesOrderFlowRendererSettings;

		public DomSurfaceHistoricalData HistoricalData
		{
			get => historicalData;
			set => historicalData = value;
		}

		public List<DomSurfaceHistoryItem> HoveredItems { get => hoveredItems; private set => hoveredItems = value; }

		public override bool UseInAutoScale { get => true; set => base.UseInAutoScale = value; }

		public DomSurfaceTradesRenderer(DomSurfaceChart domSurfaceChart)
		{
			HoveredItems = new List<DomSurfaceHistoryItem>();
			TradingPlatformardBarsChart = domSurfaceChart;
			this.tradesOrderFlowRendererSettings = new DomSurfaceSettings();
			UseInAutoScale = false;
			this.ThemeChanged(true);
		}

		/// <summary>
		/// Each early return still runs the finally block, which restores smoothing and resets the
		/// clip even when no clip was set.
		/// </summary>
		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			SmoothingMode previousSmoothingMode = gr.SmoothingMode;
			try
			{
				if (this.HistoricalData == null)
					return;

				ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams = advParams as ChartRendererDrawingAdvancedParams;
				if (chartRendererDrawingAdvancedParams == null)
					return;

				Chart chart = chartRendererDrawingAdvancedParams.EvnorixChart;
				if (chart == null)
					return;

				Rectangle clientRectangle = window.ClientRectangle;
				gr.SetClip(clientRectangle);
				gr.SmoothingMode = SmoothingMode.AntiAlias;

				List<ChartCashItemSeriesCacheScreenData> chartScreenData = chartRendererDrawingAdvancedParams.EvnorixChart.MainCashItemSeries.ChartScreenData;
				IPointsConverter pConv = chart.MainWindow.PointsConverter;
				// Half a column of the main window, used to centre each marker horizontally inside
				// its column.
				int baseS = (int)Math.Round(chart.MainWindow.XScale / 2.0);
				// In Auto mode the reference size becomes the largest LastSize among visible
				// non-gap items with a positive price. Every marker is then scaled against that
				// reference, so the biggest visible trade gets TradeMarkerSize.
				if (TradesOrderFlowRendererSettings.TradesSizeMode == TradesOrderTalveZosSizeMode.Auto)
				{
					double CustomTradeSize = 0.0;
					for (int i = chartScreenData.Count - 1; i >= 0; i--)
					{
						DomSurfaceHistoryItem DomSurfaceHistoryItem = chartScreenData[i].HistoryItem as DomSurfaceHistoryItem;
						if (DomSurfaceHistoryItem != null && !DomSurfaceHistoryItem.Gap && DomSurfaceHistoryItem.Last > 0.0)
							CustomTradeSize = Math.Max(CustomTradeSize, DomSurfaceHistoryItem.LastSize);
					}
					TradesOrderFlowRendererSettings.CustomTradeSize = CustomTradeSize;
				}

				int Width = (int)window.XScale;
				// Columns are XScale pixels wide and the newest item occupies the rightmost one,
				// so x starts one column in from the right edge.
				int x = clientRectangle.Right - Width;
				if (TradesOrderFlowRendererSettings.ShowLastLine)
				{
					List<PointF> LastLine = new List<PointF>();
					int prevx = -1;
					for (int i = chartScreenData.Count - 1; i >= 0; i--)
					{
						DomSurfaceHistoryItem DomSurfaceHistoryItem = chartScreenData[i].HistoryItem as DomSurfaceHistoryItem;
						if (DomSurfaceHistoryItem != null && !DomSurfaceHistoryItem.Gap)
						{
							// When the symbol has a last price, the line starts at it so it joins
							// the live price to the newest traded item.
							if (LastLine.Count == 0 && chartRendererDrawingAdvancedParams.Symbol != null && !chartRendererDrawingAdvancedParams.Symbol.Last.IsNanOrDefault())
								LastLine.Add(new PointF(x, (int)pConv.GetScreenY(chartRendererDrawingAdvancedParams.Symbol.Last)));
							// Each priced item adds a vertical step at the previous column's x
							// followed by a horizontal run to its own x. This makes a staircase
							// line rather than a slanted one.
							if (DomSurfaceHistoryItem.Last > 0.0)
							{
								if (prevx != -1)
									LastLine.Add(new PointF(prevx, (int)pConv.GetScreenY(DomSurfaceHistoryItem.Last)));
								LastLine.Add(new PointF(x, (int)pConv.GetScreenY(DomSurfaceHistoryItem.Last)));
								prevx = x;
							}
							// The first non-gap item anchors prevx even without a price, so the
							// next priced item steps from that column.
							if (prevx == -1)
								prevx = x;
						}
						x -= Width;
					}
					// The oldest point is extended one more column to the left, to the x reached
					// after the loop.
					if (LastLine.Count > 0)
					{
						PointF _pt = LastLine.Last();
						_pt.X = x;
						LastLine.Add(_pt);
					}
					if (LastLine.Count > 1)
					{
						// The 3-pixel theme pen is drawn first as an outline, and the configured
						// line colour is drawn over it.
						gr.DrawLines(secondaryBackColorPen, LastLine.ToArray());
						gr.DrawLines(TradesOrderFlowRendererSettings.LastLineColor.Pen, LastLine.ToArray());
					}

					if (chartRendererDrawingAdvancedParams.Symbol != null && !chartRendererDrawingAdvancedParams.Symbol.Last.IsNanOrDefault())
						chartRendererDrawingAdvancedParams.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.BidAsk, chartRendererDrawingAdvancedParams.Symbol.Last, accentBrush, null, chartRendererDrawingAdvancedParams.Symbol.FormatPrice(chartRendererDrawingAdvancedParams.Symbol.Last, TradingPlatformardBarsChart.Model)));
				}

				List<DomSurfaceHistoryItem> __hoveredItems = new List<DomSurfaceHistoryItem>();
				Width = (int)window.XScale;
				x = clientRectangle.Right - Width;
				for (int i = chartScreenData.Count - 1; i >= 0; x -= Width, i--)
				{
					DomSurfaceHistoryItem DomSurfaceHistoryItem = chartScreenData[i].HistoryItem as DomSurfaceHistoryItem;
					if (DomSurfaceHistoryItem == null || DomSurfaceHistoryItem.Gap)
						continue;
					if (DomSurfaceHistoryItem.Last <= 0.0)
						continue;
					if (DomSurfaceHistoryItem.LastSize < TradesOrderFlowRendererSettings.MinimalTradeSize)
						continue;

					// For example, LastSize 50 against a reference of 200 with TradeMarkerSize 20
					// gives 5 pixels. In Fixed mode half the fixed size is used instead, and the
					// result is never below 5.
					int tradeSize = (int)Math.Round(DomSurfaceHistoryItem.LastSize / TradesOrderFlowRendererSettings.CustomTradeSize * TradesOrderFlowRendererSettings.TradeMarkerSize);

					if (TradesOrderFlowRendererSettings.TradeMarkerSizeType == TradesMarkerSizeType.Fixed)
						tradeSize = TradesOrderFlowRendererSettings.TradeMarkerFixedSize / 2;
					tradeSize = Math.Max(5, tradeSize);

					// The marker is centred on the column. For example, x 100, baseS 5 and
					// tradeSize 12 give xR 106, xL 94 and width 12. The width is then capped at
					// TradeMarkerSize, and the square is centred vertically on the trade price.
					int xR = x + baseS + tradeSize / 2, xL = xR - tradeSize;
					if (xR - xL > TradesOrderFlowRendererSettings.TradeMarkerSize)
						xL = xR - TradesOrderFlowRendererSettings.TradeMarkerSize;
					int y = (int)pConv.GetScreenY(DomSurfaceHistoryItem.Last);
					Rectangle rect = new Rectangle(xL, y - (xR - xL) / 2, xR - xL, xR - xL);

					// An empty colour yields a null brush or pen, which suppresses that fill or
					// border. Items that are neither buy nor sell keep the "none" colours.
					Brush brush = TradesOrderFlowRendererSettings.TradeNoneColor.Color.IsEmpty ? null : TradesOrderFlowRendererSettings.TradeNoneColor.Brush;
					Pen pen = TradesOrderFlowRendererSettings.TradeNoneBorderColor.Color.IsEmpty ? null : TradesOrderFlowRendererSettings.TradeNoneBorderColor.Pen;
					Brush brushBuy = TradesOrderFlowRendererSettings.TradeBuyColor.Color.IsEmpty ? null : TradesOrderFlowRendererSettings.TradeBuyColor.Brush;
					Pen penBuy = TradesOrderFlowRendererSettings.TradeBuyBorderColor.Color.IsEmpty ? null : TradesOrderFlowRendererSettings.TradeBuyBorderColor.Pen;
					Brush brushSell = TradesOrderFlowRendererSettings.TradeSellColor.Color.IsEmpty ? null : TradesOrderFlowRendererSettings.TradeSellColor.Brush;
					Pen penSell = TradesOrderFlowRendererSettings.TradeSellBorderColor.Color.IsEmpty ? null : TradesOrderFlowRendererSettings.TradeSellBorderColor.Pen;
					AggressorFlag aggressorFlag = TradesOrderFlowRendererSettings.TradeColoringSchemeType == TradesColoringSchemeType.AggressorFlag ? DomSurfaceHistoryItem.Aggressor : Symbol.ConvertTickDirection(DomSurfaceHistoryItem.LastTickDirection);
					switch (aggressorFlag)
					{
						case AggressorFlag.Buy:
							brush = brushBuy;
							pen = penBuy;
							break;
						case AggressorFlag.Sell:
							brush = brushSell;
							pen = penSell;
							break;
					}

					// The triangle's points are built only when there is a fill brush. Without a
					// fill colour, a triangle therefore gets neither a border nor hover detection.
					Point[] marker = null;

					if (brush != null)
						switch (TradesOrderFlowRendererSettings.TradeMarkerType)
						{
							case TradesMarkerType.Circle:
								gr.FillEllipse(brush, rect);
								break;
							case TradesMarkerType.Rectangle:
								gr.FillRectangle(brush, rect);
								break;
							case TradesMarkerType.Triangle:
								marker = new Point[3];
								marker[0] = new Point(rect.Left + rect.Width / 2, rect.Top);
								marker[1] = new Point(rect.Right, rect.Bottom);
								marker[2] = new Point(rect.Left, rect.Bottom);
								gr.FillPolygon(brush, marker);
								break;
						}

					// The bounding square is only a first test. Circles and triangles are checked
					// again against their real shape, and a miss skips to the next item without
					// drawing any border for it.
					bool hovered = rect.Contains(chartRendererDrawingAdvancedParams.CursorPosition);
					if (hovered)
					{
						switch (TradesOrderFlowRendererSettings.TradeMarkerType)
						{
							case TradesMarkerType.Circle:
								if (!PointInCircle(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2, rect.Width / 2, chartRendererDrawingAdvancedParams.CursorPosition.X, chartRendererDrawingAdvancedParams.CursorPosition.Y))
									continue;
								if (TradingPlatformardBarsChart.crossHairRenderer.IsBarHighlight)
									gr.DrawEllipse(warningColorPen, rect);
								__hoveredItems.Add(DomSurfaceHistoryItem);
								break;
							case TradesMarkerType.Rectangle:
								if (TradingPlatformardBarsChart.crossHairRenderer.IsBarHighlight)
									gr.DrawRectangle(warningColorPen, rect);
								__hoveredItems.Add(DomSurfaceHistoryItem);
								break;
							case TradesMarkerType.Triangle:
								if (marker == null || !PointInTriangle(marker, chartRendererDrawingAdvancedParams.CursorPosition.X, chartRendererDrawingAdvancedParams.CursorPosition.Y))
									continue;
								if (TradingPlatformardBarsChart.crossHairRenderer.IsBarHighlight)
									gr.DrawPolygon(warningColorPen, marker);
								__hoveredItems.Add(DomSurfaceHistoryItem);
								break;
						}
					}
					else if (pen != null)
						switch (TradesOrderFlowRendererSettings.TradeMarkerType)
						{
							case TradesMarkerType.Circle:
								gr.DrawEllipse(pen, rect);
								break;
							case TradesMarkerType.Rectangle:
								gr.DrawRectangle(pen, rect);
								break;
							case TradesMarkerType.Triangle:
								if (marker != null)
									gr.DrawPolygon(pen, marker);
								break;
						}
				}

				HoveredItems = __hoveredItems;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
			finally
			{
				gr.SmoothingMode = previousSmoothingMode;
				gr.ResetClip();
			}
		}

		/// <summary>
		/// New pens and brushes are created on each call, replacing the previous ones.
		/// </summary>
		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);
			TradesOrderFlowRendererSettings.ThemeChanged();
			secondaryBackColorPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor) { Width = 3 };
			accentBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
			warningColorPen = new Pen(Application.Instance.Themes.SelectedTheme.WarningColor) { Width = 1, DashStyle = DashStyle.Dash };
		}

		public override bool FindMinMax(out double min, out double max, ChartWindow window)
		{
			// The vertical auto-fit range comes from the owning chart, not from this renderer's
			// own data.
			return TradingPlatformardBarsChart.CalculateAutoFit(out min, out max);
		}

		#region Static 함수들
		/// <summary>
		/// Compares the squared distance with the squared radius, so points on the boundary count
		/// as inside.
		/// </summary>
		private static bool PointInCircle(int centerX, int centerY, int radius, int x, int y)
		{
			return Math.Pow(x - centerX, 2) + Math.Pow(y - centerY, 2) <= Math.Pow(radius, 2);
		}

		/// <summary>
		/// The point is inside or on an edge unless the three edge cross products include both a
		/// positive and a negative value. Mixed signs mean the point lies outside at least one
		/// edge.
		/// </summary>
		private static bool PointInTriangle(Point[] marker, int x, int y)
		{
			if (marker.Length < 3)
				return false;

			int d1 = sign(marker[0], marker[1], x, y);

			int d2 = sign(marker[1], marker[2], x, y);

			int d3 = sign(marker[2], marker[0], x, y);

			if (d1 < 0 || d2 < 0 || d3 < 0)
			{
				if (d1 > 0 || d2 > 0 || d3 > 0)
				{
					return d1 == 0 && d2 == 0 && d3 == 0;
				}
			}
			return true;
		}

		/// <summary>
		/// The 2D cross product of (p2 - p1) and (point - p1). Its sign tells which side of the
		/// line through p1 and p2 the point is on, and zero means the point is on the line.
		/// </summary>
		internal static int sign(Point p1, Point p2, int x, int y)
		{
			return (p2.X - p1.X) * (y - p1.Y) - (p2.Y - p1.Y) * (x - p1.X);
		}
		#endregion
	}
}
