// DOM control (h/domcontrol): the trading objects the order columns (TradingObjectsRendererBase) keep by price, written
// from its calls (absent from the repository): an order with its label and remaining quantity, its stop-loss and
// take-profit levels, a group of objects at one price. A right click cancels (Close), dragging an order to another row
// moves it (EndDrag modifies the order's price), dragging a SL/TP level moves that level.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    internal enum VisibleObjectPaintingMode
    {
        Default,
        Dragged
    }

    internal sealed class VisibleObjectPaintingVariables
    {
        public VisibleObjectPaintingMode Mode;
    }

    internal interface IDraggableObject
    {
        /// <summary>Ends a drag: a dragged price other than the object's own commits the move.</summary>
        void EndDrag();
    }

    internal abstract class VisibleObject : IDraggableObject, IDisposable
    {
        protected readonly TradingObjectsRendererBase Renderer;
        private Point position;

        public readonly List<VisibleObject> ChildVisibleObjects = new();
        public readonly List<VisibleObject> UniteChildVisibleObjects = new();

        public virtual string Id { get; protected set; }

        public ITradingObject TradingObject { get; protected set; }

        public Font Font;
        public bool IsHover;
        public double CurrentDraggedPrice = double.NaN;
        public double ParentDraggedPrice = double.NaN;

        /// <summary>A stand-in dragged for others (its children are what moves).</summary>
        public bool Fake { get; protected set; }

        public virtual bool AllowDrag => Renderer?.IsMouseTraidingOn ?? false;

        /// <summary>The price the object stands at.</summary>
        public abstract double ValidPrice { get; }

        protected VisibleObject(TradingObjectsRendererBase renderer) => Renderer = renderer;

        protected OrderTypeLabels Labels => (Renderer as Renderers.OrderRenderers.OrderRenderer)?.Labels;

        public static VisibleObject From(ITradingObject tradingObject, ITradingObject parent, TradingObjectsRendererBase renderer)
            => tradingObject is IOrder order ? new OrderVisibleObject(order, renderer) : null;

        /// <summary>Merges another object at the same price: the row then holds both.</summary>
        public virtual VisibleObject Add(VisibleObject other)
        {
            if (other == null || other == this)
                return this;
            var group = new VisibleObjectGroup(Renderer);
            group.Add(this);
            return group.Add(other);
        }

        /// <summary>Takes an object off the row: null when nothing remains.</summary>
        public virtual VisibleObject Remove(VisibleObject other) => other == this || (other != null && other.Id == Id) ? null : this;

        public abstract void Draw(Graphics gr, Rectangle rectangle, VisibleObjectPaintingVariables variables);

        public void SetPosition(Point point) => position = point;

        public void MoveMouse(Point point) => position = point;

        public virtual bool CoversPointInObjectSpace(Point point, Rectangle rectangle) => rectangle.Contains(point);

        public virtual VisibleObject HitTest(Point point, Rectangle rectangle) => rectangle.Contains(point) ? this : null;

        public virtual bool IsDraggableField(double price) => !double.IsNaN(price);

        public virtual object GetClickedObject(Point point, int width) => this;

        /// <summary>Right click: cancel.</summary>
        public abstract void Close();

        public virtual void OnMiddleClick()
        {
        }

        public virtual void OnThemeChanged()
        {
        }

        public abstract void EndDrag();

        void IDraggableObject.EndDrag() => EndDrag();

        public virtual void Dispose()
        {
        }

        protected static Color SideColor(Side side)
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            return side == Side.Buy ? theme?.BuyColor ?? Color.SeaGreen : theme?.SellColor ?? Color.IndianRed;
        }

        protected void DrawLabel(Graphics gr, Rectangle rectangle, Color color, string text)
        {
            using (var back = new SolidBrush(Color.FromArgb(IsHover ? 200 : 140, color)))
                gr.FillRectangle(back, rectangle);
            if (Font != null && !string.IsNullOrEmpty(text))
                using (var fore = new SolidBrush(Color.White))
                using (var format = new StringFormat { LineAlignment = StringAlignment.Center, FormatFlags = StringFormatFlags.NoWrap })
                    gr.DrawString(text, Font, fore, rectangle, format);
        }
    }

    /// <summary>A working order: drawn as its side-coloured label with the remaining quantity.</summary>
    internal sealed class OrderVisibleObject : VisibleObject
    {
        public IOrder Order { get; }

        public OrderVisibleObject(IOrder order, TradingObjectsRendererBase renderer) : base(renderer)
        {
            Order = order;
            TradingObject = order;
            Id = order.Id;
        }

        private bool IsStopPrice => Order.OrderType?.Behavior is OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit
            || Core.Instance.GetOrderType(Order.OrderTypeId, Order.ConnectionId)?.Behavior is OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit;

        public override double ValidPrice => IsStopPrice ? Order.TriggerPrice : Order.Price;

        public override void Draw(Graphics gr, Rectangle rectangle, VisibleObjectPaintingVariables variables)
        {
            DrawLabel(gr, rectangle, SideColor(Order.Side), Text);
        }

        /// <summary>The order type's label from the DOM settings (by the order's type id), then the remaining quantity.</summary>
        public string Text
        {
            get
            {
                var label = Labels?.ResolveFlag(Order.OrderTypeId) ?? Order.OrderTypeId;
                var quantity = Order.Symbol?.FormatQuantity(Order.RemainingQuantity) ?? Order.RemainingQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture);
                return $"{label} {quantity}";
            }
        }

        public override void Close() => Core.Instance.CancelOrder(Order, Renderer?.SourceTitle);

        public override void EndDrag()
        {
            var price = CurrentDraggedPrice;
            CurrentDraggedPrice = double.NaN;
            if (double.IsNaN(price) || price == ValidPrice || Order is not Order order)
                return;
            var parameters = new ModifyOrderRequestParameters(order) { SendingSource = Renderer?.SourceTitle };
            if (IsStopPrice)
                parameters.TriggerPrice = price;
            else
                parameters.Price = price;
            Core.Instance.ModifyOrder(parameters);
        }
    }

    /// <summary>A stop-loss or take-profit level of an order.</summary>
    internal abstract class SlTpVisibleObject : VisibleObject
    {
        protected readonly IOrder Order;
        protected readonly int Level;

        protected SlTpVisibleObject(IOrder order, TradingObjectsRendererBase renderer, int level, string suffix) : base(renderer)
        {
            Order = order;
            Level = level;
            TradingObject = order;
            Id = order.Id + suffix + (level == 0 ? string.Empty : level.ToString());
        }

        protected abstract bool IsStopLoss { get; }

        private SlTpHolder Holder => (IsStopLoss ? Order.StopLossItems : Order.TakeProfitItems) is { } items && Level < items.Length ? items[Level] : null;

        public override double ValidPrice
        {
            get
            {
                var holder = Holder;
                if (holder == null)
                    return double.NaN;
                if (holder.PriceMeasurement == PriceMeasurement.Absolute)
                    return holder.Price;
                var basePrice = double.IsNaN(Order.Price) ? Order.TriggerPrice : Order.Price;
                var direction = (Order.Side == Side.Buy) == IsStopLoss ? -1 : 1;
                return Order.Symbol.CalculatePrice(basePrice, direction * holder.Price);
            }
        }

        public override void Draw(Graphics gr, Rectangle rectangle, VisibleObjectPaintingVariables variables)
        {
            var label = IsStopLoss ? Labels?.SL ?? "SL" : Labels?.TP ?? "TP";
            DrawLabel(gr, rectangle, SideColor(Order.Side == Side.Buy ? Side.Sell : Side.Buy), label);
        }

        /// <summary>Right click: the order keeps going without this level.</summary>
        public override void Close() => Modify(null);

        public override void EndDrag()
        {
            var price = CurrentDraggedPrice;
            CurrentDraggedPrice = double.NaN;
            if (double.IsNaN(price) || price == ValidPrice)
                return;
            Modify(IsStopLoss ? SlTpHolder.CreateSL(price, PriceMeasurement.Absolute) : SlTpHolder.CreateTP(price, PriceMeasurement.Absolute));
        }

        private void Modify(SlTpHolder holder)
        {
            if (Order is not Order order)
                return;
            var parameters = new ModifyOrderRequestParameters(order) { SendingSource = Renderer?.SourceTitle };
            if (IsStopLoss)
                parameters.StopLoss = holder;
            else
                parameters.TakeProfit = holder;
            Core.Instance.ModifyOrder(parameters);
        }
    }

    internal sealed class StopLossVisibleObject : SlTpVisibleObject
    {
        public StopLossVisibleObject(ITradingObject parent, IOrder order, TradingObjectsRendererBase renderer, int level)
            : base(order, renderer, level, LadderView.ScalperStrings.StopLossSuffix()) { }

        protected override bool IsStopLoss => true;
    }

    internal sealed class TakeProfitVisibleObject : SlTpVisibleObject
    {
        public TakeProfitVisibleObject(ITradingObject parent, IOrder order, TradingObjectsRendererBase renderer, int level)
            : base(order, renderer, level, LadderView.ScalperStrings.TakeProfitSuffix()) { }

        protected override bool IsStopLoss => false;
    }

    /// <summary>Several objects at one price: drawn as one label with their total quantity; Close cancels them all
    /// (in the cancel priority the column's settings give).</summary>
    internal sealed class VisibleObjectGroup : VisibleObject
    {
        private readonly List<VisibleObject> objects = new();

        public VisibleObjectGroup(TradingObjectsRendererBase renderer) : base(renderer)
        {
        }

        public override string Id { get => null; protected set { } }

        public IReadOnlyList<VisibleObject> GetObjects() => objects.ToArray();

        public override double ValidPrice => objects.Count > 0 ? objects[0].ValidPrice : double.NaN;

        public override VisibleObject Add(VisibleObject other)
        {
            if (other is VisibleObjectGroup group)
                objects.AddRange(group.objects.Where(o => !objects.Contains(o)));
            else if (other != null && !objects.Contains(other))
                objects.Add(other);
            return this;
        }

        public override VisibleObject Remove(VisibleObject other)
        {
            objects.RemoveAll(o => o == other || (other?.Id != null && o.Id == other.Id));
            return objects.Count switch
            {
                0 => null,
                1 => objects[0],
                _ => this
            };
        }

        public override VisibleObject HitTest(Point point, Rectangle rectangle) => rectangle.Contains(point) ? this : null;

        public override void Draw(Graphics gr, Rectangle rectangle, VisibleObjectPaintingVariables variables)
        {
            var orders = objects.OfType<OrderVisibleObject>().Select(o => o.Order).ToArray();
            if (orders.Length == 0)
            {
                objects.FirstOrDefault()?.Draw(gr, rectangle, variables);
                return;
            }
            var quantity = orders.Sum(o => o.RemainingQuantity);
            var text = $"{orders.Length}x {orders[0].Symbol?.FormatQuantity(quantity) ?? quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)}";
            DrawLabel(gr, rectangle, SideColor(orders[0].Side), text);
        }

        public override void Close()
        {
            var orders = objects.OfType<OrderVisibleObject>().Select(o => o.Order).ToList();
            if (Renderer != null && orders.Count > 0)
                orders = Renderer.FilterOrders(orders);
            foreach (var order in orders)
                Core.Instance.CancelOrder(order, Renderer?.SourceTitle);
            foreach (var level in objects.Where(o => o is not OrderVisibleObject))
                level.Close();
        }

        public override void EndDrag()
        {
            var price = CurrentDraggedPrice;
            CurrentDraggedPrice = double.NaN;
            foreach (var item in objects)
            {
                item.CurrentDraggedPrice = price;
                item.EndDrag();
            }
        }
    }

    /// <summary>A button drawn on a trading object (a click on it acts, no pop-up).</summary>
    internal sealed class ActionButtonObject
    {
    }
}
