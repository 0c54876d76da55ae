/*
 * Overlays the DOM surface chart with a shaded, dashed-edged column at each screen item flagged as
 * a gap, labelled vertically with the time to the next item or a no-ticks text. Draw reads the
 * screen data of the chart passed in the advanced params and walks it right to left across the
 * window, clipped to the window and restoring the previous clip afterwards. Localize fills the two
 * label strings, and ThemeChanged rebuilds the pen and brushes from the selected theme; the
 * constructor calls ThemeChanged so these exist before the first Draw.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// The Evnorix gaps renderer.
    /// </summary>
    public class DomSurfaceGapsRenderer: ChartBaseRenderer
    {
        #region Fields

        private readonly StringFormat stringFormat;
        private string GapTickCountString;
        private string GapNoTicksString;
        private readonly Font labelFont;
        private Pen pen;
        private SolidBrush gapBrush;
        private SolidBrush labelBrush;

        #endregion

        #region Constructors

        /// <summary>
        /// Inits object instance
        /// </summary>
        public DomSurfaceGapsRenderer()
        {
            // Vertical, centred text so the label runs along the narrow gap column.
            this.stringFormat = new StringFormat();
            this.stringFormat.FormatFlags = StringFormatFlags.DirectionVertical;
            this.stringFormat.LineAlignment = StringAlignment.Center;
            this.stringFormat.Alignment = StringAlignment.Center;
            this.labelFont = new Font(gs.qf.gbSansSerif(), 8f);
            ThemeChanged(true);
        }

        #endregion
        
        #region Methods

        /// <summary>
        /// Draws the gap areas with their labels
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            ChartRendererDrawingAdvancedParams advancedParams = advParams as ChartRendererDrawingAdvancedParams;
            // Without advanced params carrying a chart with screen data there is nothing to place,
            // so nothing is drawn.
            if (advancedParams == null || advancedParams.EvnorixChart?.MainCashItemSeries?.ChartScreenData == null)
            {
                return;
            }
            // The caller's clip is saved here and restored in finally, since Draw narrows it to
            // the window rectangle.
            var screenArea = gr.ClipBounds;
            try
            {
                ChartCashItemSeries cashItem = advancedParams.EvnorixChart.MainCashItemSeries;
                List<ChartCashItemSeriesCacheScreenData> chartScreenData = cashItem.ChartScreenData;
                Rectangle windowRect = window.ClientRectangle;
                gr.SetClip(windowRect);
                int xScale = (int) window.XScale;
                // x is the left edge of the newest item's slot at the window's right edge; with
                // xScale 4 and Right 800, the last three items start at 796, 792 and 788.
                double x = windowRect.Right - xScale;
                for (int i = chartScreenData.Count - 1; i >= 0; i += -1)
                {
                    if (chartScreenData[i].HistoryItem is DomSurfaceHistoryItem { Gap: true } evnorix)
                    {
                        // Draw evnorix area
                        int gapWidth = 18;
                        // Columns are at least 18 wide and right-aligned with the item's slot:
                        // with xScale 4 the rectangle starts at x + 4 - 18, 14 pixels left of the
                        // slot.
                        gapWidth = Math.Max(gapWidth, xScale);
                        Rectangle gapRect = new Rectangle((int) (x + xScale - gapWidth), windowRect.Top, gapWidth, windowRect.Bottom);
                        gr.FillRectangle(this.gapBrush, gapRect);
                        gr.DrawLine(this.pen, gapRect.Left, gapRect.Top, gapRect.Left, gapRect.Bottom);
                        gr.DrawLine(this.pen, gapRect.Right, gapRect.Top, gapRect.Right, gapRect.Bottom);
                        string gapText;
                        // With no next item on screen, or when this gap is the newest item in
                        // history, there is no interval to measure, so the no-ticks text is used.
                        if ((i + 1 >= chartScreenData.Count || chartScreenData[i + 1].HistoryItem == null) || (cashItem.CashItem.historicalData.Count > 0 && (DomSurfaceHistoryItem)cashItem.CashItem.historicalData[0, SeekOriginHistory.End] == evnorix))
                        {
                            gapText = this.GapNoTicksString;
                        }
                        else
                        {
                            // Item times are in ticks, so the label shows the gap length from this
                            // item to the next; a difference of 600,000,000 ticks reads as 60
                            // seconds.
                            gapText = this.GapTickCountString + gs.qf.Separator() + ChartUtils.ToTimeSpanString(TimeSpan.FromTicks(chartScreenData[i + 1].Time - chartScreenData[i].Time), TimeSpanFormat.All);
                        }

                        gr.DrawString(gapText, this.labelFont, this.labelBrush, gapRect, this.stringFormat);
                    }
                    // x moves one slot left for every item, gap or not, so columns stay aligned
                    // with their items.
                    x -= xScale;
                }
            }
            catch
            {
            }
            finally
            {
                gr.SetClip(screenArea);
            }
        }
        
        /// <summary>
        /// Overriden to localize the gap labels
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            // Draw shows these fields as set by the latest Localize call.
            this.GapTickCountString = loc._(ls.Evnorix_TickCount, null, gs.qf.Delimiter);
            this.GapNoTicksString = loc._(ls.Evnorix_NoTicks, null, gs.qf.Delimiter);
        }
        
        /// <inheritdoc />
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // Half-transparent (alpha 127) dashed pen in the theme's warning colour for the column
            // edges; the label brush takes the warning colour as it is.
            this.pen = new Pen(Color.FromArgb(127, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor));
            this.pen.DashStyle = DashStyle.Dash;
            this.gapBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            this.labelBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor);
        }

        #endregion
    }
}
