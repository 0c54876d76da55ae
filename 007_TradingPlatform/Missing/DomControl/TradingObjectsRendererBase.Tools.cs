// Ladder trading objects: the order columns (TradingObjectsRendererBase) under the hidden names
// src/_'s order, position and SL/TP tools (VisibleObject and its subclasses) call their owner by: forwards to its readable members,
// and the side colour sets the tools paint with (CustomScalper's ColumnColors: Color1/Color2 text and body of an order or
// position, Color4/Color3 text and body of an SL/TP), from the theme.
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using CustomScalper.Settings;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    internal abstract partial class TradingObjectsRendererBase
    {
        /// <summary>The order labels set in the DOM settings (the order columns').</summary>
        internal OrderTypeLabels 낒냩남 => (this as Renderers.OrderRenderers.OrderRenderer)?.Labels;

        /// <summary>The buy side's colours.</summary>
        internal ColumnColors 낒냩냄 => SideColors(Application.Instance.Themes.SelectedTheme.BuyColor);

        /// <summary>The sell side's colours.</summary>
        internal ColumnColors 낒냩냋 => SideColors(Application.Instance.Themes.SelectedTheme.SellColor);

        /// <summary>The colours of a tool of no one side (a group of both sides).</summary>
        internal ColumnColors 낒냩낟 => SideColors(Application.Instance.Themes.SelectedTheme.InfoColor);

        /// <summary>The linked column a tool's SL/TP stands in (null: this one).</summary>
        internal TradingObjectsRendererBase 낒냩난 => OwnerRenderer;

        internal IComparer<Position> 냕() => GetPositionComparer();

        internal void 낿(double price, 난.VisibleObject tool) => Add(price, tool);

        internal bool 낒(double price, 난.VisibleObject tool) => Remove(price, tool);

        internal List<IOrder> 낿(List<IOrder> orders) => FilterOrders(orders);

        /// <summary>The tools of a row of several (a group of orders or positions); null for a single tool.</summary>
        private static 난.VisibleObject[] GroupItems(난.VisibleObject tool)
            => tool is 냣.ScalperToolItem { Count: > 1 } group ? Enumerable.Range(0, group.Count).Select(group.GetItem).ToArray() : null;

        private static ColumnColors SideColors(Color side) => new()
        {
            Color1 = Application.Instance.Themes.SelectedTheme.ActiveTextColor,
            Color2 = side,
            Color3 = side,
            Color4 = side
        };
    }
}
