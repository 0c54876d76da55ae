// DOM control: the DOM ladder's order columns (buy, sell, buy+sell), written from DOMControl's calls on
// the repository's TradingObjectsRendererBase: they show the account's working orders on the symbol (the buy and sell
// columns also its open positions) and their SL/TP levels at their prices, and a pop-up of the orders at a row
// (SubOrdersRenderer).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    /// <summary>A pop-up over the ladder showing the parts of a clicked trading object; while shown, the order columns
    /// leave the mouse to it.</summary>
    internal abstract class Level2VisualizationSettingsBlock : ScalperRendererBase
    {
        protected ITradingObjectsRenderer Owner { get; private set; }

        protected object Shown { get; private set; }

        protected Rectangle Anchor { get; private set; }

        protected Level2VisualizationSettingsBlock()
        {
            Visible = false;
        }

        public void Show(ITradingObjectsRenderer owner, object shown, Rectangle anchor)
        {
            Owner = owner;
            Shown = shown;
            Anchor = anchor;
            Visible = true;
        }

        public void Hide()
        {
            Visible = false;
            Shown = null;
        }
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.OrderRenderers
{
    /// <summary>The orders (and their SL/TP) at a clicked row, one line each; a right click on a line cancels that order,
    /// a click elsewhere closes the pop-up.</summary>
    internal class SubOrdersRenderer : Level2VisualizationSettingsBlock, ITradingObjectsRendererParent
    {
        private readonly ScalperGeneralSettings settings;
        private readonly Level2ModelBase model;

        public SubOrdersRenderer(ScalperGeneralSettings settings, Level2ModelBase model)
        {
            this.settings = settings;
            this.model = model;
        }

        public void ShowSubOrders(ITradingObjectsRenderer renderer, VisibleObject visibleObject, Rectangle rectangle) => Show(renderer, visibleObject, rectangle);

        private IOrder[] Orders => Shown switch
        {
            냣.ScalperToolItem { Count: > 1 } group => Enumerable.Range(0, group.Count).Select(group.GetItem).OfType<냤.ScalperOrderTool>().Select(o => o.Order).Where(o => o != null).ToArray(),
            냤.ScalperOrderTool { Order: not null } order => new[] { order.Order },
            _ => Array.Empty<IOrder>()
        };

        private Rectangle LineRectangle(int index) => new Rectangle(Anchor.X, Anchor.Bottom + index * model.Tick_HeightPixel, Math.Max(Anchor.Width, 120), model.Tick_HeightPixel);

        public override void Draw(Graphics gr)
        {
            if (!Visible || settings.MainTextFont == null)
                return;
            var orders = Orders;
            var theme = Application.Instance?.Themes?.SelectedTheme;
            using var back = new SolidBrush(theme?.SecondaryBackColor ?? Color.Black);
            using var fore = new SolidBrush(theme?.PrimaryTextColor ?? Color.White);
            for (var i = 0; i < orders.Length; i++)
            {
                var line = LineRectangle(i);
                gr.FillRectangle(back, line);
                var o = orders[i];
                gr.DrawString($"{o.Side} {o.Symbol?.FormatQuantity(o.RemainingQuantity)} @ {o.Symbol?.FormatPrice(double.IsNaN(o.Price) ? o.TriggerPrice : o.Price)}", settings.MainTextFont, fore, line);
            }
        }

        public override bool ProcessMouseClick(ScalperMouseNativeEventArgs e)
        {
            if (!Visible)
                return false;
            var orders = Orders;
            for (var i = 0; i < orders.Length; i++)
                if (LineRectangle(i).Contains(e.Location))
                {
                    if (e.Button == NativeMouseButtons.Right)
                        Core.Instance.CancelOrder(orders[i], Owner?.SourceTitle);
                    return true;
                }
            Hide();
            return true;
        }
    }

    /// <summary>An order column: the account's working orders on the symbol at their prices.</summary>
    internal abstract class OrderRenderer : TradingObjectsRendererBase
    {
        internal OrderTypeLabels Labels { get; }

        private protected OrderRenderer(ScalperGeneralSettings settings, DOMDataModelBase dataModel, IGetOrderParameters getOrderParameters, SubOrdersRenderer subOrders, IModifierKeys modifier, Action clearCache, OrderTypeLabels labels)
            : base(settings, dataModel, getOrderParameters, subOrders, modifier, clearCache, subOrders)
        {
            Labels = labels;
        }

        /// <summary>The symbol or account changed: the orders of the new pair are shown.</summary>
        public void UpdateAccountSymbol()
        {
            Clear();
            if (Level2Model.Symbol != null && Level2Model.Account != null)
                Reload();
        }

        /// <summary>Drops the rows and loads them again (after a tick size change).</summary>
        public void ClearCachesAndResetRequest() => UpdateAccountSymbol();
    }

    /// <summary>The buy+sell order column.</summary>
    internal class BrushRenderer : OrderRenderer
    {
        internal BrushRenderer(ScalperGeneralSettings settings, DOMDataModelBase dataModel, IGetOrderParameters getOrderParameters, SubOrdersRenderer subOrders, IModifierKeys modifier, Action clearCache, OrderTypeLabels labels)
            : base(settings, dataModel, getOrderParameters, subOrders, modifier, clearCache, labels) { }

        protected override bool IsSupportedObject(ITradingObject tradingObject) => tradingObject is IOrder;
    }

    /// <summary>The buy or the sell order column: its side's orders and open positions.</summary>
    internal class SideBrushRenderer : BrushRenderer
    {
        public Side Side { get; }

        internal SideBrushRenderer(ScalperGeneralSettings settings, DOMDataModelBase dataModel, Side side, IGetOrderParameters getOrderParameters, SubOrdersRenderer subOrders, IModifierKeys modifier, Action clearCache, OrderTypeLabels labels)
            : base(settings, dataModel, getOrderParameters, subOrders, modifier, clearCache, labels)
        {
            Side = side;
        }

        protected override bool IsSupportedObject(ITradingObject tradingObject) => tradingObject is IOrder or Position && tradingObject.Side == Side;
    }
}
