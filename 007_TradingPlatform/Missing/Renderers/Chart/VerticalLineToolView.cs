// Chart centre: the vertical line's view, absent from the repository (the alert vertical line derives
// from it; ToolView creates it for the vertical line tool). Written after the horizontal line's view: a line over the
// window's height at the point's time, hit-tested along it, with its label drawn at the top.
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class VerticalLineToolView : LineBasedToolView
    {
        public override string Title => DrawingType.VerticalLine.GetDescription();

        public VerticalLineToolView(DataCacheTool tool)
            : base(tool)
        {
            // One label, kept in billetRects[0].
            BilletsCount = 1;
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            return IsSelectedLineWithRay(new Point(screenPoints[0][0], screenRect.Top), new Point(screenPoints[0][0], screenRect.Bottom), DrawingRayType.NoRay, screenRect, x, y);
        }

        protected override string GetFormattedLabel(ChartWindow ww, ChartRendererDrawingAdvancedParams param, LabelBasedLineDataCacheTool.LineLabelDataFormat format)
        {
            if (format == LabelBasedLineDataCacheTool.LineLabelDataFormat.Value)
                return new DateTime((long)dataCacheTool.Points[0][0], DateTimeKind.Utc).ToSelectedTimeZone().ToString();
            return base.GetFormattedLabel(ww, param, format);
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                var tool = dataCacheTool as LabelBasedLineDataCacheTool;
                bool highlight = this.selection.CurrentState == SelectionState.Selected || this.selection.CurrentState == SelectionState.Hovered;
                var pen = highlight ? dataCacheTool.PenHighlight : dataCacheTool.Pen;
                Rectangle clientRect = ww.ClientRectangle;
                int x = screenPoints[0][0];
                if (x >= clientRect.Left && x <= clientRect.Right)
                {
                    gr.DrawLine(pen, x, clientRect.Top, x, clientRect.Bottom);
                    if (tool != null && tool.ShowLabel)
                        DrawBillet(gr, GetFormattedLabel(ww, param, tool.LabelDataFormat), x, clientRect.Top, x, clientRect.Bottom);
                }
                base.Draw(gr, ww, param);
            }
            catch
            {
            }
        }

        /// <summary>Draws the label beside the line, 3 px right of it and below the top.</summary>
        protected virtual void DrawBillet(Graphics gr, string text, float startPointX, float startPointY, float endPointX, float endPointY)
        {
            if (dataCacheTool is not LabelBasedLineDataCacheTool tool)
                return;
            billetRects[0] = DrawBilletWithText(gr, text, tool.Font, new Point((int)startPointX + 3, (int)startPointY + 3));
        }
    }
}
