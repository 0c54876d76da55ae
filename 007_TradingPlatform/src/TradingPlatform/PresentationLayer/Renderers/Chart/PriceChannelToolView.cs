using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// Implements drawing of a price channel
	/// </summary>
	public class PriceChannelToolView : BaseCurveToolView
	{
		private Point lineStart;
		private Point lineEnd;
		private Point channelStart;
		private Point channelEnd;

		private Point middleStart;
		private Point middleEnd;
		private bool pendingFullUpdate;
        private double channelOffset;

        /// <summary>
		/// Returns tool name
		/// </summary>
		public override string Title => Loc.PriceChannel;

        private readonly PriceChannelDataCacheTool priceChannelTool;

        /// <summary>
        /// Initializes a new instance of the <see cref="PriceChannelToolView"/> class.
        /// </summary>
        public PriceChannelToolView(DataCacheTool tool)
            : base(tool)
		{
            priceChannelTool = tool as PriceChannelDataCacheTool;
        }

		/// <summary>
		/// Draws the <see cref="ChartObjectsDrawingContainer"/>
		/// </summary>
		/// <param name="gr"><see cref="Graphics"/></param>
		/// <param name="ww"><see cref="ChartWindow"/></param>
		/// <param name="param"><see cref="ChartRendererDrawingAdvancedParams"/></param>
		public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
		{
		    Draw(gr, ww, false);

			base.Draw(gr, ww, param);
		}

		private void Draw(Graphics gr, ChartWindow ww, bool dash)
		{
			// Anchor points in screen pixels: index 0 and 1 define the trend line, index 2 is the
			// point the parallel channel line passes through.
			double x1 = screenPoints[0][0];
			double y1 = screenPoints[0][1];

			double x2 = screenPoints[1][0];
			double y2 = screenPoints[1][1];

			double x3 = screenPoints[2][0];
			double y3 = screenPoints[2][1];

			ToolView.DrawLineWithRay(gr, ww, x1, y1, x2, y2, dataCacheTool.RayType, dataCacheTool.Pen, dataCacheTool.PenRay, dash, dataCacheTool.PenHalo);

			// A vertical trend line has no finite slope, so only the first line is drawn and the
			// cached channel and middle points keep their previous values.
			if (x2 != x1)
			{
				var rect = ww.ClientRectangle;

				var slope = (y2 - y1) / (x2 - x1);
				// The parallel line shares the trend slope and passes through the third point.
				// Example: slope 0.5 and point 3 at (100, 80) give an intercept of 80 - 50 = 30.
				var yIntercept = y3 - slope * x3;

				lineStart = new Point((int)x1, (int)y1);
				lineEnd = new Point((int)x2, (int)y2);

				// The channel line reuses the trend line's X range so that both lines span the
				// same columns and the fill polygon stays a parallelogram.
				channelStart = new Point(lineStart.X, (int)(x1 * slope + yIntercept));
				channelEnd = new Point(lineEnd.X, (int)(x2 * slope + yIntercept));

				// The middle line lies halfway between the trend Y and the channel Y at each end.
				// Example: 40 and 80 give 60.
				middleStart = new Point(lineStart.X, (int)((channelStart.Y + y1) / 2.0));
				middleEnd = new Point(lineEnd.X, (int)((channelEnd.Y + y2) / 2.0));

				ToolView.DrawLineWithRay(gr, ww, channelStart.X, channelStart.Y, channelEnd.X, channelEnd.Y, dataCacheTool.RayType, dataCacheTool.Pen, dataCacheTool.PenRay, dash, dataCacheTool.PenHalo);

			    if (priceChannelTool != null)
			    {
			        if (priceChannelTool.MiddleLineShowed)
			        {
			            ToolView.DrawLineWithRay(gr, ww,
			                middleStart.X, middleStart.Y, middleEnd.X, middleEnd.Y,
			                priceChannelTool.RayType, priceChannelTool.middleLinePen, priceChannelTool.middleLineRayPen, dash, priceChannelTool.middleLineRayPen);
			        }

			        if (priceChannelTool.fill)
			        {
			            var brush = priceChannelTool.FillBrush;
			            // The vertex order runs channel, channel, trend, trend, so the edges do
			            // not cross and the parallelogram fills without a bow-tie.
			            gr.FillPolygon(brush, new[] { channelStart, channelEnd, lineEnd, lineStart });
			            // With a ray to the left, a second polygon fills the gap between the
			            // leftmost anchor points and the left edge of the client area.
			            if (dataCacheTool.RayType == DrawingRayType.LeftRay || dataCacheTool.RayType == DrawingRayType.DoubleRay)
			            {
			                var p = GetIntersectionPointOfTwoLines(rect.Left, rect.Top, rect.Left, rect.Bottom,
			                    lineStart.X, lineStart.Y, lineEnd.X, lineEnd.Y, out var state1);
			                var p4 =GetIntersectionPointOfTwoLines(rect.Left, rect.Top, rect.Left, rect.Bottom,
			                    channelStart.X, channelStart.Y, channelEnd.X, channelEnd.Y, out var state2);

			                // This fills only when both lines meet the edge with state 1. Other
			                // states leave p at (0,0), which would give a wrong polygon.
			                if (state1 == 1 && state2 == 1)
			                {
								// The inner corners are whichever channel and trend points lie
								// further left, so the fill stays joined to the segment polygon.
								DrawingHelper.FillPolygon(gr, brush, new[] { channelStart.X < channelEnd.X ? channelStart : channelEnd, lineStart.X < lineEnd.X ? lineStart : lineEnd, p, p4 }, rect);
			                }
			            }
			            // This mirrors the left-ray case toward the right edge and uses the
			            // rightmost anchor points.
			            if (dataCacheTool.RayType == DrawingRayType.RightRay || dataCacheTool.RayType == DrawingRayType.DoubleRay)
			            {
			                var p = GetIntersectionPointOfTwoLines(rect.Right, rect.Top, rect.Right, rect.Bottom,
			                    lineStart.X, lineStart.Y, lineEnd.X, lineEnd.Y, out var state1);
			                var p4 = GetIntersectionPointOfTwoLines(rect.Right, rect.Top, rect.Right, rect.Bottom,
			                    channelStart.X, channelStart.Y, channelEnd.X, channelEnd.Y, out var state2);

			                if (state1 == 1 && state2 == 1)
			                {
								DrawingHelper.FillPolygon(gr, brush, new[] { channelStart.X > channelEnd.X ? channelStart : channelEnd, lineStart.X > lineEnd.X ? lineStart : lineEnd, p, p4 }, rect);
			                }
			            }
			        }
                }
			}
		}

		/// <summary>
		/// Updates screen points for the chart objects container
		/// </summary>
		/// <param name="ww"><see cref="ChartWindow"/></param>
		/// <param name="cashItemSeries"><see cref="ChartCashItemSeries"/></param>
		public override void UpdateScreenPoints(ChartWindow ww, ChartCashItemSeries cashItemSeries = null)
		{
			base.UpdateScreenPoints(ww, cashItemSeries);

			if (dataCacheTool.ForceUpdateAdditionalPoints)
			{
				dataCacheTool.ForceUpdateAdditionalPoints = false;
				// Index -1 is passed so the derived third point is recomputed in full after a
				// forced refresh.
				UpdateAdditionalPoints(ww, -1, null);
			}
		}

		internal override void UpdateAdditionalPoints(ChartWindow ww, int selectedScreenPoint, ChartCashItemSeries cashItemSeries = null)
		{
		    try
		    {
				UpdateScreenPointsALL(ww, cashItemSeries, true);

				// A full recompute runs when the channel point itself moves (index 2), when the
				// call is forced (-1), or when one is pending.
				var needUpdateAll = selectedScreenPoint == 2 || selectedScreenPoint == -1 || pendingFullUpdate;
				// The points are copied, changed and written back as a whole, so the setter sees a
				// new array and does not get an in-place edit.
				var points = dataCacheTool.CopyPoints();
				points[2] = UpdateScreenPoints2(ww, selectedScreenPoint, needUpdateAll, !pendingFullUpdate, cashItemSeries);
				dataCacheTool.Points = points;
				pendingFullUpdate = false;
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}
		}

		private double[] UpdateScreenPoints2(ChartWindow ww, int selectedScreenPoint, bool needUpdateAll, bool fromOutside, ChartCashItemSeries cashItemSeries = null)
		{
			double[] array = new double[2];

			var p1 = new Point(screenPoints[0][0], screenPoints[0][1]);
			var p2 = new Point(screenPoints[1][0], screenPoints[1][1]);
			var p3 = new Point(screenPoints[2][0], screenPoints[2][1]); 

			double t = p2.Y - p1.Y;
			double dX = p2.X - p1.X;

			// When points 0 and 1 coincide, the slope is undefined and a zeroed point is returned.
			if (t == 0 && dX == 0)
			{
				return array;
			}

			double xChanel = screenPoints[2][0];
			double yChanel = screenPoints[2][1];

			if (needUpdateAll && dX != 0)
			{
				// k and b are the Y-intercepts of the trend line and the channel line, and their
				// difference is the constant vertical channel width. Example: intercepts 20 and 50
				// give an offset of 30. A vertical trend line has no intercepts, so the third point
				// then stays where it is.
				var k = p1.Y - (t / dX) * p1.X;
				var b = p3.Y - (t / dX) * p3.X;

				channelOffset = b - k;

				// The third point is moved to the channel line above the trend line's horizontal
				// midpoint.
				xChanel = (p1.X + p2.X) / 2;
				yChanel = xChanel * t / dX + b;
			}

			// When a trend endpoint is dragged, the channel keeps its stored vertical offset, so
			// it moves with the trend line and keeps its width.
			if (selectedScreenPoint == 0 || selectedScreenPoint == 1)
			{
				xChanel = (p1.X + p2.X) / 2;

				// A zero offset is read as "not yet computed", so a channel of exactly zero width
				// is recomputed from the current points.
				if (channelOffset == 0 && dX != 0)
				{
					var k = p1.Y - (t / dX) * p1.X;
					var b = p3.Y - (t / dX) * p3.X;
					channelOffset = b - k;
				}

				yChanel = (screenPoints[0][1] + screenPoints[1][1]) / 2 + channelOffset;
			}

			// The screen position is converted back to data space. Relative and log series need
			// the inverse transform so that the stored price matches the axis scale.
			array[0] = ww.PointsConverter.GetDataX(xChanel);
			if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Relative)
			{
				array[1] = cashItemSeries.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(yChanel));
			}
			else if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Log)
			{
				array[1] = cashItemSeries.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(yChanel));
			}
			else
			{
				array[1] = ww.PointsConverter.GetDataY(yChanel);
			}

			return array;
		}

		/// <summary>
		/// Finds selected points in chart objects container
		/// </summary>
		/// <param name="x">the X coordinate </param>
		/// <param name="y">the Y coordinate </param>
		/// <returns>The index of nearest point </returns>
		protected override int FindSelectedPoint(int x, int y)
		{
			// Hit tolerance is 8 pixels on each axis, because the comparisons are strict.
			const int eps = 9;

			for (var i = 0; i < 3; ++i)
			{
				var point = screenPoints[i];
				if ((point[0] - x < eps) && (point[0] - x > -eps) && (point[1] - y < eps) && (point[1] - y > -eps))
				{
					return i;
				}
			}

			return -1;
		}

		/// <summary>
		/// Checks wether been selected according coordinations and  
		/// </summary>
		/// <param name="x">the X coordinate</param>
		/// <param name="y">the Y coordinate</param>
		/// <param name="screenRect">a chart window's <see cref="Rectangle"/> </param>
		/// <returns></returns>
		public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
		{
			return IsSelectedLineWithRay(lineStart, lineEnd, screenRect, x, y) ||
				IsSelectedLineWithRay(channelStart, channelEnd, screenRect, x, y) ||
				IsSelectedLineWithRay(middleStart, middleEnd, screenRect, x, y);
		}

		/// <summary>
		/// Left empty on purpose so the base class draws no lines of its own. This view draws all
		/// three lines in Draw.
		/// </summary>
		protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
		{ }

		/// <summary>
		/// Calculates the intersection point of two lines
		/// </summary>
		/// <param name="p1_1X">First line first X coordinate</param>
		/// <param name="p1_1Y">First line first Y coordinate</param>
		/// <param name="p1_2X">First line second X coordinate</param>
		/// <param name="p1_2Y">First line second Y coordinate</param>
		/// <param name="p2_1X">Second line first X coordinate</param>
		/// <param name="p2_1Y">Second line first Y coordinate</param>
		/// <param name="p2_2X">Second line second X coordinate</param>
		/// <param name="p2_2Y">Second line second Y coordinate</param>
		/// <param name="state">
		///Iteger object that indicates result of calculation.
		///- 1 if  the point is an intersection of two lines - belongs all.
		///- 0 if the lines intercese outside the segment.
		///- -1 if Gone beyond the definition.
		///-2 Not defined
		/// </param>
		/// <returns></returns>
		public static Point GetIntersectionPointOfTwoLines(float p1_1X, float p1_1Y, float p1_2X,
			float p1_2Y, float p2_1X, float p2_1Y, float p2_2X, float p2_2Y, out int state)
		{
			state = -2;
			var p = new Point();
			// Solves the parametric intersection, and r is the position along the first line, with
			// 0 at its first point and 1 at its second. The division runs before the zero checks,
			// but floats give infinity or NaN and do not throw.
			var denomerator = (p2_2X - p2_1X) * (p1_1Y - p2_1Y) - (p2_2Y - p2_1Y) * (p1_1X - p2_1X);
			var numerator = (p2_2Y - p2_1Y) * (p1_2X - p1_1X) - (p2_2X - p2_1X) * (p1_2Y - p1_1Y);
			var r = denomerator / numerator;

			// A zero numerator with a non-zero denominator means parallel lines.
			if (numerator == 0 && denomerator != 0)
			{
				state = -1;
			}
			else if (denomerator == 0 && numerator == 0)
			{
				state = 0;
			}
			else
			{
				p.X = (int)(p1_1X + r * (p1_2X - p1_1X));
				p.Y = (int)(p1_1Y + r * (p1_2Y - p1_1Y));

				var flagD = p.X >= p1_1X;
				var flagD1 = p.X <= p1_1X;
				var flagD2 = p.X >= p2_1X;
				var flagD3 = p.X <= p2_1X;
				var flagD4 = p.Y >= p1_1Y;
				var flagD5 = p.Y <= p1_1Y;
				var flagD6 = p.Y >= p2_1Y;
				var flagD7 = p.Y <= p2_1Y;

				// Each pair is a value and its complement, so this test is always true and any
				// crossing found gets state 1.
				if ((flagD || flagD1) && (flagD2 || flagD3) && (flagD4 || flagD5) && (flagD6 || flagD7))
				{ state = 1; }
			}
			return p;
		}
	}
}
