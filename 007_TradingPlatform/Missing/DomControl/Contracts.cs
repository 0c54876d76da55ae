// DOM control: the contracts DOMControl implements and its column renderers take, written from their
// callers (DOMControl, TradingObjectsRendererBase); the repository holds none of them.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    /// <summary>A ladder whose columns share the width (fractions of it) or keep their own pixel widths.</summary>
    public interface IAutoSizeColumnsControl
    {
        bool AutoSizeColumns { get; set; }

        bool AdjustPanelWidth { get; set; }

        int TotalColumnsWidth { get; }

        event Action OnLayoutRenderers;

        void FitAllColumnsWidth();
    }

    /// <summary>A ladder that can collapse the empty rows between the best bid and ask.</summary>
    public interface ICollapsedSpreadControl
    {
        bool CollapseSpread { get; set; }

        event Action CollapseSpreadChanged;
    }

    /// <summary>A ladder that keeps the price centred.</summary>
    public interface IAutoCenteringControl
    {
        AutoCenteringMode AutoCenteringMode { get; set; }

        ScalperAutocenterDirection CenterDirection { get; }

        event Action AutocenterChanged;

        event Action AutocenterBehaviourChanged;
    }

    /// <summary>A ladder that can show the implied order book.</summary>
    public interface IImpliedOrderBookControl
    {
        ImplicitOrderBookType BookType { get; set; }

        bool SupportImpliedBook { get; }

        event Action BookTypeChanged;
    }

    /// <summary>A column showing trading objects (orders, SL/TP) by price.</summary>
    public interface ITradingObjectsRenderer : 너.너낵
    {
        Symbol Symbol { get; }

        bool IsMouseTraidingOn { get; }

        string SourceTitle { get; }

        void Close(double price);
    }

    /// <summary>The renderer that owns the order columns' pop-ups (the sub-orders block).</summary>
    internal interface ITradingObjectsRendererParent
    {
        void ShowSubOrders(ITradingObjectsRenderer renderer, VisibleObject visibleObject, Rectangle rectangle);
    }

    /// <summary>A column width change asked by dragging the column's right edge.</summary>
    public sealed class ScalperColumnUpdate
    {
        public ScalperColumnRendererBase Column { get; }

        public int NewWidth { get; }

        public ScalperColumnUpdate(ScalperColumnRendererBase column, int newWidth)
        {
            Column = column;
            NewWidth = newWidth;
        }
    }

    /// <summary>A translucent band the order columns paint over the rows a new buy/sell would take.</summary>
    public sealed class HighlightArea
    {
        public Color BackColor;
        public Color TextColor;
        public Color Color;
        public Color ForeColor;
        public string Text;

        public void Draw(Graphics gr, Rectangle rectangle, Font font)
        {
            using (var back = new SolidBrush(BackColor))
                gr.FillRectangle(back, rectangle);
            using (var pen = new Pen(Color))
                gr.DrawRectangle(pen, rectangle);
            if (!string.IsNullOrEmpty(Text) && font != null)
                using (var text = new SolidBrush(TextColor))
                    gr.DrawString(Text, font, text, rectangle.X + 2, rectangle.Y);
        }
    }
}

namespace 너
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>What a ladder's columns read from the control: the order type a click places and the spread state
    /// (the hidden name the src/_ columns and OrderHintRenderer take; IShowSpread is its alias, DomControl/Aliases.cs).</summary>
    public interface IShowSpread : IMousePriceProvider
    {
        /// <summary>The order type a click on a size cell places (limit, or stop with Shift / the stop setting).</summary>
        OrderType OrderType { get; }

        /// <summary>The quantity editing overlay is shown (clicks don't trade then).</summary>
        bool InEditQuantityMode { get; }

        bool CollapseSpread { get; }

        /// <summary>The frame pen of the new order there (buy/sell colour).</summary>
        Pen NewOrderRectanglePen { get; }
    }

    /// <summary>The price under the mouse in a trading column (NaN: none): what src/_'s new-order hint OrderHintRenderer
    /// reads its price from (the control).</summary>
    public interface IMousePriceProvider
    {
        double MouseOnPrice { get; }
    }

    /// <summary>The cursor's place in the control, where OrderHintRenderer draws its hint (ScalperControlBase's
    /// CurCursorLocation).</summary>
    public interface ICursorLocationProvider
    {
        Point CurCursorLocation { get; }
    }

    /// <summary>A column that feeds on one of the model's caches (book changes, recent trades): the cache runs while one is active
    /// (src/_'s hidden name; IScalperCacheClientRenderer is its alias).</summary>
    public interface IScalperCacheClientRenderer
    {
        bool IsActiveCacheClient { get; }
    }

    /// <summary>The owner of the src/_ book columns (the control, or the buy/sell order column beside them): the prices
    /// of its trading objects, whose cells the columns mark (IShowInSpread under the columns' hidden name).</summary>
    public interface 너낵 : IShowInSpread
    {
    }
}
