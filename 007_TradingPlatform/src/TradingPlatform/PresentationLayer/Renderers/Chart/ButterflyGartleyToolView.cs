using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using Strings = TradingPlatform.PresentationLayer.Plugins.Strings;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ButterflyGartleyToolView : ToolView
    {
        /// <summary>
        /// Typed view of the tool data, used for the fill flag, fill brush and pen; the as-cast
        /// leaves it null when the tool is not a FillableDataCacheTool.
        /// </summary>
        FillableDataCacheTool dataTool;
        public override string Title => Strings.Butterfly;
        /// <summary>
        /// Label texts indexed by point number 0 to 4; DrawLabels reads labels[i] for each
        /// initialized point.
        /// </summary>
        string[] labels = {Strings.Start,Strings.Top,Strings.AB,Strings.BC,Strings.D};
        /// <summary>
        /// Screen points as Point structs, rebuilt from screenPoints at the start of every Draw and
        /// read afterwards by hit testing and line drawing.
        /// </summary>
        Point[] screenPointsParsed = new Point[5];

        public ButterflyGartleyToolView(DataCacheTool tool)
            : base(tool)
        {
            // Nine billet slots: 0 to 4 hold the point labels, and the ratio billets go to
            // PointLevel - 1 + nr for nr 1 to 4, which is slots 5 to 8 if PointLevel is 5.
            BilletsCount = 9;
            dataTool = dataCacheTool as FillableDataCacheTool;
        }
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (dataCacheTool.PointsInitialized > 0)
            {
                // The array is reallocated only when the point count changes, so it is reused from
                // frame to frame.
                if (screenPointsParsed.Length != screenPoints.Length) screenPointsParsed = new Point[screenPoints.Length];
                for (int i = 0; i < screenPoints.Length; i++)
                {
                    screenPointsParsed[i] = new Point(screenPoints[i][0], screenPoints[i][1]);
                }
                // The first triangle always uses points 0, 1 and 2, even while fewer points are
                // initialized.
                Point[] overridePoints = screenPointsParsed.Take(3).ToArray();
                if (dataTool.fill) DrawingHelper.FillPolygon(gr, dataTool.FillBrush, overridePoints, ww.ClientRectangle);
                DrawingHelper.DrawPolygon(gr, dataTool.Pen, overridePoints, ww.ClientRectangle);
                DrawingHelper.DrawLine(gr, dataCacheTool.Pen, screenPointsParsed[1], screenPointsParsed[3], ww.ClientRectangle);
                //xb
                if (dataCacheTool.PointsInitialized > 1)
                    DrawDashedLine(gr, screenPointsParsed[0], screenPointsParsed[2], 1);
                // Ratio 2 compares the move from point 2 to 3 with the move from 1 to 2 and sits
                // midway between points 1 and 3; ratio 1 above sits between points 0 and 2.
                if (dataCacheTool.PointsInitialized > 2)
                    DrawDashedLine(gr, screenPointsParsed[1], screenPointsParsed[3], 2);
                if (dataCacheTool.PointsInitialized > 3)
                {
                    // Once the fourth point exists, the second triangle (points 2, 3, 4), the 0-4
                    // line and ratios 3 and 4 are added.
                    overridePoints = new[] { screenPointsParsed[2], screenPointsParsed[3], screenPointsParsed[4] };
                    if (dataTool.fill) DrawingHelper.FillPolygon(gr, dataTool.FillBrush, overridePoints, ww.ClientRectangle);
                    DrawingHelper.DrawPolygon(gr, dataTool.Pen, overridePoints, ww.ClientRectangle);
                    DrawingHelper.DrawLine(gr, dataCacheTool.Pen, screenPointsParsed[0], screenPointsParsed[4], ww.ClientRectangle);
                    DrawDashedLine(gr, screenPointsParsed[2], screenPointsParsed[4], 3);
                    DrawDashedLine(gr, screenPointsParsed[0], screenPointsParsed[4], 4);
                }
                // Labels are drawn after the pattern lines, so their billets sit on top.
                DrawLabels(gr);
            }
            base.Draw(gr, ww, param);
        }

        void DrawLabels(Graphics gr)
        {
            // The loop starts at 1 because each label's side is decided by comparing point i with
            // point i - 1; the start label is drawn inside the i == 1 pass.
            for (int i = 1; i < dataCacheTool.PointsInitialized; i++)
            {
                string label = labels[i];
                Size s = gr.MeasureString(label, dataCacheTool.Font).ToSize();
                // Screen Y grows downward, so when the previous point is lower on screen, point i
                // is a peak. Its label then goes above it by the text height plus 10 pixels;
                // otherwise it goes 10 pixels below.
                int dY = screenPointsParsed[i - 1].Y > screenPointsParsed[i].Y ? -s.Height-10 : 10;
                Point p = new Point(screenPointsParsed[i].X - s.Width / 2, screenPointsParsed[i].Y + dY);
                billetRects[i] = DrawBilletWithText(gr, label, dataCacheTool.Font, p);
                if (i == 1)
                {
                    // The start label mirrors the test against point 1 and reuses the size
                    // measured for labels[1].
                    dY = screenPointsParsed[1].Y > screenPointsParsed[0].Y ? -s.Height - 10 : 10;
                    p = new Point(screenPointsParsed[0].X - s.Width / 2, screenPointsParsed[0].Y + dY);
                    billetRects[0] = DrawBilletWithText(gr, labels[0], dataCacheTool.Font, p);
                }
            }
        }
        void DrawDashedLine(Graphics gr, Point start, Point end, int nr)
        {
            string priceMove = GetMoveRatio(nr);
            Size s = gr.MeasureString(priceMove, dataCacheTool.Font).ToSize();
            // Centres the billet on the segment midpoint: start (0, 0), end (100, 40) and a 20x10
            // text give a corner at (40, 15).
            int x = (start.X + end.X - s.Width) / 2;
            int y = (start.Y + end.Y - s.Height) / 2;
            Point p = new Point(x, y);
            billetRects[dataCacheTool.PointLevel - 1 + nr] = DrawBilletWithText(gr, priceMove, dataCacheTool.Font, p);
        }

        string GetMoveRatio(int nr)
        {
            // nr 0 has no previous move, so it yields an empty label.
            if (nr < 1)
                return string.Empty;
            // The price of each data point is at index 1; if point nr and nr - 1 have the same
            // price, the label is empty and no division happens.
            double prevMove = dataCacheTool.Points[nr][1] - dataCacheTool.Points[nr - 1][1];
            if (prevMove == 0)
                return string.Empty;
            // For nr 1 to 3 the result is |P[nr+1] - P[nr]| / |P[nr] - P[nr-1]|: prices 100, 110,
            // 104 at nr 1 give 6 / 10, formatted as 0.6000. For nr 4 it is |P1 - P4| / |P1 - P0|.
            double val = nr < 4 ? Math.Abs(dataCacheTool.Points[nr + 1][1] - dataCacheTool.Points[nr][1]) / Math.Abs(prevMove) : Math.Abs(dataCacheTool.Points[1][1] - dataCacheTool.Points[4][1]) / Math.Abs(dataCacheTool.Points[1][1] - dataCacheTool.Points[0][1]);
            return val.ToString("F4");
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Hit-tests the four connecting segments 1-3, 0-4, 2-4 and 0-2; anything else falls
            // through to the base check.
            if (IsSelectedLineWithRay(screenPointsParsed[1], screenPointsParsed[3], screenRect, x, y) || IsSelectedLineWithRay(screenPointsParsed[0], screenPointsParsed[4], screenRect, x, y) || IsSelectedLineWithRay(screenPointsParsed[2], screenPointsParsed[4], screenRect, x, y) || IsSelectedLineWithRay(screenPointsParsed[0], screenPointsParsed[2], screenRect, x, y))
                return true;
            else
                return base.IsSelectCheck(x, y, screenRect);
        }
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // In the selected state only the point markers are drawn.
            DrawAllPoints(gr, ww);
        }

        protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
        {
            // Connects each consecutive pair of points up to index PointLevel - 1.
            for (int i = 0; i < (dataCacheTool.PointLevel - 1); i++)
            {
                int j = (i + 1) < dataCacheTool.PointLevel ? (i + 1) : 0;
                DrawingHelper.DrawLine(gr, dataCacheTool.Pen, screenPointsParsed[i], screenPointsParsed[j], ww.ClientRectangle);
            }
        }
    }
}
