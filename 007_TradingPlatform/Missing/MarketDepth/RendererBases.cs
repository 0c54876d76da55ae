// Bases of the market-depth control's renderers that the repository lacks (written from their callers:
// src/_/DayRangeRenderer.cs, TotalsRowRenderer.cs, LadderViewRendererGrid.cs and the market-depth columns).
namespace 넎
{
    using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
    using TradingPlatform.PresentationLayer.Renderers.Scalper;
    using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

    /// <summary>
    /// A ladder renderer bound to the ladder's general settings (<see cref="낒넑낤"/>: fonts, grid, value formatting) and
    /// to its data model (<see cref="낒날넎"/>: rows, tick height, symbol).
    /// </summary>
    internal abstract class LadderRendererBase : ScalperRendererBase
    {
        protected readonly ScalperGeneralSettings 낒넑낤;

        protected readonly Level2ModelBase 낒날넎;

        protected LadderRendererBase(ScalperGeneralSettings settings, Level2ModelBase model)
        {
            낒넑낤 = settings;
            낒날넎 = model;
        }
    }
}

namespace 냣
{
    using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
    using TradingPlatform.PresentationLayer.Renderers.Scalper;

    /// <summary>
    /// A renderer drawn over the ladder's data area, bound to its data model only (<see cref="낒날넎"/>).
    /// </summary>
    internal abstract class LadderDataRendererBase : ScalperRendererBase
    {
        protected readonly Level2ModelBase 낒날넎;

        protected LadderDataRendererBase(Level2ModelBase model)
        {
            낒날넎 = model;
        }
    }
}

namespace 너
{
    using System.ComponentModel;

    /// <summary>
    /// Which grid lines the data grid draws: none, the columns' right edges, the rows' tops, or both.
    /// </summary>
    internal enum 너낸
    {
        [Description("None")]
        None,
        /// <summary>Vertical lines at each visible column's right edge.</summary>
        [Description("Vertical")]
        낒냶낾,
        /// <summary>Horizontal lines at each row's top.</summary>
        [Description("Horizontal")]
        낒냶낓,
        /// <summary>Both kinds.</summary>
        [Description("Both")]
        낒냶낻,
    }

    /// <summary>
    /// Draws a column's total in its header cell (the column's "header like total" mode), with the total's filter
    /// colours, as the totals row does.
    /// </summary>
    internal class 너냟
    {
        private readonly TotalCellPainter painter = new TotalCellPainter();

        public void 낿(System.Drawing.Graphics gr, DOMColumns.DOMColumnBase column, System.Drawing.Rectangle rect, System.Drawing.Brush brush, System.Drawing.Font font, System.Drawing.StringFormat format)
            => painter.Draw(gr, column, rect, brush, font, format);
    }
}

namespace 냤
{
    using System.Drawing;

    /// <summary>A column that draws its own header cell (the header calls it instead of drawing the header text).</summary>
    internal interface IHeaderCellRenderer
    {
        void 낿(Graphics gr, Font font, Brush brush, Rectangle rect, StringFormat format);
    }
}
