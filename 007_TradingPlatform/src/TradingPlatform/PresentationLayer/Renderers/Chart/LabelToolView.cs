/*
 * Draws the label's text area at one of four window corners, offset by XDistance and YDistance. In
 * the main window, the top corners are kept clear of an info window docked at the top. The
 * position comes from GetTextSize, and only then is the text size updated and the text area set
 * and drawn.
 */
using System.Drawing;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Interfaces;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// LabelToolView
    /// </summary>
    public class LabelToolView : TextToolView
    {
        /// <summary>
        /// Constructs a graphical representation of a LabelDataCacheTool object.
        /// </summary>
        /// <param name="dcTool">DataCacheTool</param>
        public LabelToolView(DataCacheTool dcTool) : base(dcTool)
        {
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            int loadBarHeight = 0;
            if (ww.IsMainWindow)
            {
                // Only the first InfoWindowRenderer counts, and its height applies only when it is
                // docked at the top; otherwise the offset stays 0.
                var loadBar = ww.GetAllRenderers.Where(a => a is InfoWindowRenderer).FirstOrDefault() as InfoWindowRenderer;

                if (loadBar != null && loadBar.Docked == InfoWindow.InfoWindowDockingType.Top)
                {
                    loadBarHeight = loadBar.LastBounds.Height;
                }
            }

            LabelDataCacheTool labelDataCacheTool = ((LabelDataCacheTool)this.dataCacheTool);
            var dimfonts = GetTextSize(gr);

            // CornerNum 0 to 3 selects top-left, top-right, bottom-left or bottom-right, offset
            // inward by XDistance and YDistance; the right and bottom corners also subtract the
            // text size. The top corners sit below a top-docked info window.
            int x = 0, y = 0;
            // A CornerNum outside 0 to 3 leaves the text area at (0, 0).
            switch (labelDataCacheTool.CornerNum)
            {
                case 0:
                {
                    x = ww.ClientRectangle.Left + labelDataCacheTool.XDistance;
                    y = ww.ClientRectangle.Top + loadBarHeight + labelDataCacheTool.YDistance;
                }
                break;
                case 1:
                {
                    x = ww.ClientRectangle.Right - labelDataCacheTool.XDistance - (int)dimfonts.Width;
                    y = ww.ClientRectangle.Top + loadBarHeight + labelDataCacheTool.YDistance;
                }
                break;
                case 2:
                {
                    x = ww.ClientRectangle.Left + labelDataCacheTool.XDistance;
                    y = ww.ClientRectangle.Bottom - (int)dimfonts.Height - labelDataCacheTool.YDistance;
                }
                break;
                case 3:
                {
                    x = ww.ClientRectangle.Right - labelDataCacheTool.XDistance - (int)dimfonts.Width;
                    y = ww.ClientRectangle.Bottom - (int)dimfonts.Height - labelDataCacheTool.YDistance;
                }
                break;
            }

            // The size is refreshed after the position has been computed from GetTextSize, and
            // base.Draw is not called.
            this.UpdateTextSize(gr);
            this.SetTextAreas(x, y);
            this.DrawTextArea(gr, this.TextArea, this.SelectedArea);
        }
    }
}
