// DOM control: the book columns of the DOM ladder (size, orders count, money, their cumulative forms,
// imbalance), written from DOMControl's calls. Each draws its value from DOMDataModelBase's rows (Size, NumberOrders,
// Size x Price, CumulativeSize/Count/Money, Imbalance) for the rows of its side (DataType). The size, count and money
// columns trade: a left click on a row places an order of the control's order type at that row's price through the
// panel's order parameters (buy on the bid side, sell on the ask side).
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 너
{
    /// <summary>Which side's rows a book column shows (the src/_ columns' hidden names; Quantity is its alias).</summary>
    public enum Quantity
    {
        /// <summary>Both sides.</summary>
        Best,
        Bid,
        Ask,
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers
{
    /// <summary>How a book column writes its quantity.</summary>
    public enum QuantityFormat
    {
        Default,
        Sum
    }

    /// <summary>A column of one book value per row (the side's rows only, by DataType).</summary>
    public abstract class ScalperLevelValueRenderer : ScalperColumnRenderer
    {
        public Quantity DataType { get; set; } = Quantity.Best;

        public QuantityFormat QuantityFormat { get; set; }

        protected ScalperLevelValueRenderer(ScalperGeneralSettings settings, Level2ModelBase model, IModifierKeys modifier) : base(settings, model, modifier)
        {
        }

        /// <summary>The row's value (NaN: none).</summary>
        protected abstract double GetValue(ScalperDataItemBase item);

        protected virtual string Format(double value) => FormatQuantity(value);

        protected bool IsOfSide(ScalperDataItemBase item) => DataType switch
        {
            Quantity.Bid => item.Type == ScalperDataItemType.Bid,
            Quantity.Ask => item.Type == ScalperDataItemType.Ask,
            _ => item.Type != ScalperDataItemType.Spread
        };

        public override string GetCellText(ScalperDataItemBase item)
        {
            if (item == null || !IsOfSide(item))
                return null;
            var value = GetValue(item);
            return double.IsNaN(value) || value <= 0 ? null : Format(value);
        }

        protected override Color GetCellBackColor(ScalperDataItemBase item)
        {
            if (item == null)
                return Color.Empty;
            var theme = Application.Instance?.Themes?.SelectedTheme;
            if (theme == null)
                return Color.Empty;
            if (IsSupportedHighlightingBestBid && (item.AdditionalType & ScalperDataItemAdditionalType.BestBid) != 0)
                return Color.FromArgb(60, theme.BuyColor);
            if (IsSupportedHighlightingBestAsk && (item.AdditionalType & ScalperDataItemAdditionalType.BestAsk) != 0)
                return Color.FromArgb(60, theme.SellColor);
            return Color.Empty;
        }

        public override double TotalValue
        {
            get
            {
                var items = Level2Model?.Items;
                return items == null ? double.NaN : items.ToArray().Where(i => i != null && IsOfSide(i)).Sum(i => { var v = GetValue(i); return double.IsNaN(v) ? 0 : v; });
            }
        }

        public override string TotalText
        {
            get
            {
                var total = TotalValue;
                return double.IsNaN(total) ? string.Empty : Format(total);
            }
        }
    }

    /// <summary>A book column on which a click trades (size, count, money).</summary>
    public abstract class ScalperTradingValueRenderer : ScalperLevelValueRenderer
    {
        private readonly IGetOrderParameters getOrderParameters;
        private readonly IShowSpread control;
        private readonly IShowInSpread tradeObjects;
        private readonly INativeWindow window;
        private Pen buyPen, sellPen;

        /// <summary>The price of the row under the mouse (NaN: the mouse is not over the column).</summary>
        public double MouseOnPrice { get; private set; } = double.NaN;

        /// <summary>The pen of the new-order frame drawn around the row under the mouse (buy or sell colour).</summary>
        public Pen NewOrderRectanglePen => SideAt(MouseOnPrice) == Side.Sell ? (sellPen ??= new Pen(Application.Instance?.Themes?.SelectedTheme?.SellColor ?? Color.Red)) : (buyPen ??= new Pen(Application.Instance?.Themes?.SelectedTheme?.BuyColor ?? Color.Green));

        protected ScalperTradingValueRenderer(ScalperGeneralSettings settings, DOMDataModelBase model, IModifierKeys nativeControl, IGetOrderParameters getOrderParameters, IShowSpread control, IShowInSpread tradeObjects, INativeWindow window)
            : base(settings, model, nativeControl)
        {
            this.getOrderParameters = getOrderParameters;
            this.control = control;
            this.tradeObjects = tradeObjects;
            this.window = window;
        }

        /// <summary>The side an order at this price takes: the column's side, else the row's side (bid rows and below buy).</summary>
        public Side SideAt(double price)
        {
            if (DataType == Quantity.Bid)
                return Side.Buy;
            if (DataType == Quantity.Ask)
                return Side.Sell;
            var model = DomModel;
            var row = model?.Items?.ToArray().FirstOrDefault(i => i != null && i.Price == price);
            if (row != null && row.Type == ScalperDataItemType.Bid)
                return Side.Buy;
            if (row != null && row.Type == ScalperDataItemType.Ask)
                return Side.Sell;
            var ask = model?.CurrentAsk ?? double.NaN;
            return !double.IsNaN(ask) && price >= ask ? Side.Sell : Side.Buy;
        }

        /// <summary>Own orders' prices are written in bold.</summary>
        public override void Draw(Graphics gr)
        {
            base.Draw(gr);
            if (!Visible || double.IsNaN(MouseOnPrice) || DomModel == null)
                return;
            var y = DomModel.PriceToPixel(Rectangle.Top, MouseOnPrice);
            gr.DrawRectangle(NewOrderRectanglePen, Rectangle.X, y, Rectangle.Width - 1, Level2Model.Tick_HeightPixel - 1);
        }

        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            if (base.ProcessMouseMove(e))
                return true;
            var price = Rectangle.Contains(e.Location) && DomModel != null ? DomModel.PixelToPrice(Rectangle.Y, e.Y) : double.NaN;
            if (price.Equals(MouseOnPrice))
                return false;
            MouseOnPrice = price;
            e.NeedRedraw = true;
            return true;
        }

        public override bool ProcessMouseLeave(EventArgs e)
        {
            MouseOnPrice = double.NaN;
            return false;
        }

        /// <summary>A left click on a row places an order at the row's price (limit price, or trigger price of a stop).</summary>
        public override bool ProcessMouseClick(ScalperMouseNativeEventArgs e)
        {
            if (!Visible || e.Button != NativeMouseButtons.Left || !Rectangle.Contains(e.Location) || DomModel == null)
                return false;
            if (control?.InEditQuantityMode == true || Level2Model.IsMouseTradingLocked || Level2Model.Symbol == null || Level2Model.Account == null)
                return false;
            var price = DomModel.PixelToPrice(Rectangle.Y, e.Y);
            if (double.IsNaN(price))
                return false;
            var orderType = control?.OrderType;
            var parameters = getOrderParameters.CurrentPlaceOrderParameters(orderType);
            if (parameters == null)
                return false;
            parameters.Symbol ??= Level2Model.Symbol;
            parameters.Account ??= Level2Model.Account;
            parameters.Side = SideAt(price);
            if (orderType != null)
                parameters.OrderTypeId = orderType.Id;
            if (orderType?.Behavior == OrderTypeBehavior.Stop)
                parameters.TriggerPrice = price;
            else
                parameters.Price = price;
            parameters.SendingSource ??= getOrderParameters.SendingSource;
            getOrderParameters.TryPlaceOrder(parameters);
            e.NeedRedraw = true;
            return true;
        }

        protected override Color GetCellTextColor(ScalperDataItemBase item)
            => tradeObjects != null && item != null && tradeObjects.GetTradeObjectsPrices()?.Contains(item.Price) == true
                ? Application.Instance?.Themes?.SelectedTheme?.AccentColor ?? base.GetCellTextColor(item)
                : base.GetCellTextColor(item);
    }

    /// <summary>The money per row (size x price).</summary>
    public class MoneyRenderer : ScalperTradingValueRenderer
    {
        public MoneyRenderer(ScalperGeneralSettings settings, DOMDataModelBase model, IRenderingNativeControl nativeControl, IGetOrderParameters getOrderParameters, IShowSpread control, IShowInSpread tradeObjects, INativeWindow window)
            : base(settings, model, nativeControl, getOrderParameters, control, tradeObjects, window) { }

        protected override double GetValue(ScalperDataItemBase item) => item.Size * item.Price;

        protected override string Format(double value) => Level2Model?.Symbol?.FormatPrice(value) ?? value.ToString(System.Globalization.CultureInfo.InvariantCulture);
    }

    /// <summary>The side's size summed from the best price to the row.</summary>
    public class CumulativeSizeRenderer : ScalperLevelValueRenderer
    {
        public CumulativeSizeRenderer(ScalperGeneralSettings settings, Level2ModelBase model, IRenderingNativeControl nativeControl) : base(settings, model, nativeControl) { }

        protected override double GetValue(ScalperDataItemBase item) => item.CumulativeSize;

        public override double TotalValue => double.NaN;
    }

    /// <summary>The side's money summed from the best price to the row.</summary>
    public class CumulativeMoneyRenderer : ScalperLevelValueRenderer
    {
        public CumulativeMoneyRenderer(ScalperGeneralSettings settings, Level2ModelBase model, IRenderingNativeControl nativeControl) : base(settings, model, nativeControl) { }

        protected override double GetValue(ScalperDataItemBase item) => item.CumulativeMoney;

        protected override string Format(double value) => Level2Model?.Symbol?.FormatPrice(value) ?? value.ToString(System.Globalization.CultureInfo.InvariantCulture);

        public override double TotalValue => double.NaN;
    }

    /// <summary>The book's imbalance per row (percent; the DOM column "pressure").</summary>
    public class ImbalanceRenderer : ScalperLevelValueRenderer
    {
        /// <summary>The settings' group under the imbalance switch (its highlight values).</summary>
        public SettingItemSeparatorGroup HighlightValueSeparator { get; } = new SettingItemSeparatorGroup(nameof(HighlightValueSeparator));

        public ImbalanceRenderer(ScalperGeneralSettings settings, DOMDataModelBase model, IRenderingNativeControl nativeControl) : base(settings, model, nativeControl) { }

        protected override double GetValue(ScalperDataItemBase item) => Math.Abs(item.Imbalance);

        public override string GetCellText(ScalperDataItemBase item)
            => item == null || !IsOfSide(item) || double.IsNaN(item.Imbalance) || item.Imbalance == 0 ? null : item.Imbalance.ToString("0.#", System.Globalization.CultureInfo.InvariantCulture) + "%";

        public override double TotalValue => double.NaN;
    }
}
