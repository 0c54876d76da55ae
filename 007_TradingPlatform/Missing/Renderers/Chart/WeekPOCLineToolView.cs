// Chart centre: the view of the week's POC line (WeekPOCLineDataCacheTool), absent from the repository:
// the POC line's view, which draws the tool's own line, and the lines of its periods (days, weeks) across the window,
// each in its pen with a label of its name, POC price and value as the tool's display switches ask.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class WeekPOCLineToolView : POCLineToolView
    {
        public WeekPOCLineToolView(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
        {
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            base.Draw(gr, ww, param);

            if (this.dataCacheTool is not WeekPOCLineDataCacheTool tool || this.chart?.Model?.Symbol == null)
                return;

            var rect = ww.ClientRectangle;
            var symbol = this.chart.Model.Symbol;
            foreach (var item in tool.AllItems)
            {
                if (item.Hidden || !item.ShowLine || !item.LoadingTaskFinished || double.IsNaN(item.POCPrice) || item.POCValue == double.MinValue)
                    continue;

                int y = (int)Math.Round(ww.PointsConverter.GetScreenY(item.POCPrice));
                if (y < rect.Top || y > rect.Bottom)
                    continue;

                gr.DrawLine(item.Pen, rect.Left, y, rect.Right, y);

                var parts = new List<string>();
                if (tool.DisplayLabelText && !string.IsNullOrEmpty(item.Label))
                    parts.Add(item.Label);
                if (tool.DisplayPrice)
                    parts.Add(symbol.FormatPrice(item.POCPrice));
                if (tool.DisplayVolume)
                    parts.Add(VolumeProfileUtils.FormatValue(item.POCValue, item.Field, symbol, this.chart.FormattedValueProvider));
                if (parts.Count == 0)
                    continue;

                var text = string.Join(" ", parts);
                var size = gr.MeasureString(text, tool.Font);
                this.DrawBilletWithText(gr, text, tool.Font, new Point(rect.Right - (int)size.Width - this.floatingRightDeltaX, y - (int)size.Height - 2), item.Color);
            }
        }
    }
}
