/*
 * Draws a tooltip tool as a chain of anchor points, each with a text billet and an optional
 * polyline joining them. Draw copies each point's screen coordinates into a reused array. For
 * every point that should be visible, it measures that point's text and places the billet above or
 * below the point by comparing it with a neighbouring point. The billet rectangles from one frame
 * set the horizontal centring of the next.
 */
namespace DrawingToolViews
{
    using System.Drawing;
    using TradingPlatform.PresentationLayer.Helpers;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using tooltips = DrawingTools.TooltipsDataCacheTool;

    internal class TooltipsToolView : ToolView
    {
        /// <summary>
        /// Sized once to PointLevel and overwritten on every Draw, so Draw assumes the tool's point
        /// count never grows after construction.
        /// </summary>
        private readonly Point[] linePoints;
        private readonly Point[] billetPoints;
        private readonly tooltips tooltipsTool;

        public override string Title => g.qf.낗냺();

        /// <summary>
        /// Creates new instance
        /// </summary>
        /// <param name="tool">Tools data cache</param>
        internal TooltipsToolView(DataCacheTool tool)
            : base(tool)
        {
            this.linePoints = new Point[tool.PointLevel];
            this.billetPoints = new Point[tool.PointLevel];
            this.BilletsCount = tool.PointLevel;
            // The as cast yields null for any other tool type; Draw reads ShowBillets, ShowLine
            // and point texts from this field.
            this.tooltipsTool = tool as tooltips;
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            base.Draw(gr, ww, param);
            
            for (int i = 0; i < this.dataCacheTool.PointLevel; i++)
            {
                // Line points are copied before the skip checks below, so the polyline still
                // passes through points whose billet is hidden.
                this.linePoints[i].X = this.screenPoints[i][0];
                this.linePoints[i].Y = this.screenPoints[i][1];
                // The first point's billet is shown only while the tool is selected or being
                // created.
                if (i == 0 && Tool.CurrentState != SelectionState.Selected && !Tool.IsCreating)
                {
                    continue;
                }

                if (Tool.IsCreating)
                {
                    // While creating, points not yet placed by the user get no billet.
                    if (this.dataCacheTool.PointsInitialized <= i)
                    {
                        continue;
                    }
                }

                var text = this.tooltipsTool.GetPointText(i);
                var sizeFloat = gr.MeasureString(text, this.dataCacheTool.Font);
                if (this.tooltipsTool.ShowBillets)
                {
                    // Point 0 is compared with point 1, and any other point with its predecessor.
                    // If that compared point sits lower on screen (larger Y), the billet goes
                    // above: for example, point 0 at Y=150 and point 1 at Y=100 gives a billet at
                    // 100-height-10.
                    var index = i == 0 ? 1 : i - 1;
                    var kdex = i == 0 ? 0 : i;
                    var bilceY = this.linePoints[index].Y > this.linePoints[kdex].Y ? -(int)sizeFloat.Height - 10 : 8;
                    // The previous frame's billet width centres the billet; on the first frame
                    // that width is 0, so the text width divided by 1.3 is used instead.
                    this.billetPoints[i].X = this.linePoints[i].X - (this.billetRects[i].Width != 0 ?
                    this.billetRects[i].Width / 2 : (int)(sizeFloat.Width / 1.3));
                    this.billetPoints[i].Y = this.linePoints[i].Y + bilceY;
                    this.billetRects[i] = DrawBilletWithText(gr, text, this.dataCacheTool.Font, this.billetPoints[i], this.dataCacheTool.FontColor);
                }
            }

            if (this.tooltipsTool.ShowLine)
            {
                DrawingHelpers.DrawingUtils.DrawPolyline(gr, this.dataCacheTool.Pen, this.linePoints, ww.ClientRectangle);
            }
        }
    }
}
