// DOM control: the DOM ladder's non-column parts, written from DOMControl's calls (absent from the
// repository): the column header (names, column chooser), the totals bar, the rows' background, the centre line, the
// day range map, the orders table, the compact book/trade strip and the new-order hint.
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

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers
{
    internal static class DomPaint
    {
        public static Color Text(ScalperGeneralSettings settings) => settings?.MainTextColor?.Color ?? Application.Instance?.Themes?.SelectedTheme?.PrimaryTextColor ?? Color.White;

        public static void Center(Graphics gr, string text, Font font, Color color, Rectangle rectangle)
        {
            if (font == null || string.IsNullOrEmpty(text))
                return;
            using var brush = new SolidBrush(color);
            using var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center, FormatFlags = StringFormatFlags.NoWrap };
            gr.DrawString(text, font, brush, rectangle, format);
        }
    }

    /// <summary>The column names over the columns; its context menu shows/hides the columns (not the hidden twins).</summary>
    public class ScalperHeaderRenderer : ScalperRendererBase
    {
        private readonly ScalperGeneralSettings settings;
        private Action columnsChanged;

        public bool AllowSetColumnsVisibility { get; set; }

        public List<ScalperColumnRendererBase> ColumnRenderers { get; set; }

        public bool UseSettingsFromColumn { get; set; }

        public ScalperHeaderRenderer(ScalperGeneralSettings settings) => this.settings = settings;

        public void SubscribeOnColumnsChanged(Action handler) => columnsChanged += handler;

        public override void Draw(Graphics gr)
        {
            if (!Visible)
                return;
            base.Draw(gr);
            foreach (var column in ColumnRenderers?.Where(c => c.Visible) ?? Enumerable.Empty<ScalperColumnRendererBase>())
                DomPaint.Center(gr, column.Name, (UseSettingsFromColumn ? column.ContentFont : null) ?? settings.MainTextFont, DomPaint.Text(settings),
                    new Rectangle(column.Rectangle.X, Rectangle.Y, column.Rectangle.Width, Rectangle.Height));
        }

        public override IEnumerable<NativeMenuItem> GetMenuItems(NativeMouseEventArgs e)
        {
            if (!AllowSetColumnsVisibility || !Rectangle.Contains(e.Location) || ColumnRenderers == null)
                return null;
            return ColumnRenderers.Where(c => !c.Hidden).Select(c => new NativeMenuItem
            {
                Text = c.Name,
                Checked = c.Visible,
                Action = _ =>
                {
                    c.Visible = !c.Visible;
                    columnsChanged?.Invoke();
                }
            }).ToList();
        }
    }

    /// <summary>The columns' totals under the rows.</summary>
    public class ScalperTotalRenderer : ScalperRendererBase
    {
        private readonly ScalperGeneralSettings settings;
        private readonly Level2ModelBase model;
        private readonly List<ScalperColumnRendererBase> columns;

        public ScalperTotalRenderer(ScalperGeneralSettings settings, Level2ModelBase model, List<ScalperColumnRendererBase> columns)
        {
            this.settings = settings;
            this.model = model;
            this.columns = columns;
        }

        public override void Draw(Graphics gr)
        {
            if (!Visible)
                return;
            base.Draw(gr);
            foreach (var column in columns.Where(c => c.Visible))
                DomPaint.Center(gr, column.TotalText, settings.MainTextFont, DomPaint.Text(settings), new Rectangle(column.Rectangle.X, Rectangle.Y, column.Rectangle.Width, Rectangle.Height));
        }
    }

    /// <summary>The orders of the account on the symbol as a small table (price, side, quantity) over the price column.</summary>
    public class ScalperOrderTableRenderer : ScalperRendererBase
    {
        private readonly Level2ModelBase model;

        public ScalperOrderTableRenderer(Level2ModelBase model)
        {
            this.model = model;
            Visible = false;
        }

        public override void Draw(Graphics gr)
        {
            if (!Visible || model.Symbol == null || model.Account == null)
                return;
            var font = new Font(FontFamily.GenericSansSerif, 8);
            var orders = Core.Instance.GetOrdersAndLocalOrders().Where(o => o.Account == model.Account && model.Symbol.IsSameAs(o.Symbol)).ToArray();
            for (var i = 0; i < orders.Length; i++)
                DomPaint.Center(gr, $"{orders[i].Side} {model.Symbol.FormatQuantity(orders[i].RemainingQuantity)} @ {model.Symbol.FormatPrice(orders[i].Price)}", font, DomPaint.Text(null),
                    new Rectangle(Rectangle.X, Rectangle.Y + i * model.Tick_HeightPixel, Rectangle.Width, model.Tick_HeightPixel));
        }
    }

    /// <summary>A compact strip with the best bid/ask and the last trade (shown in the compact mode).</summary>
    public class CompactScalperBookTradeRenderer : ScalperRendererBase
    {
        private readonly ScalperGeneralSettings settings;
        private readonly DOMDataModelBase model;

        public CompactScalperBookTradeRenderer(ScalperGeneralSettings settings, DOMDataModelBase model, IRenderingNativeControl nativeControl)
        {
            this.settings = settings;
            this.model = model;
            Visible = false;
        }

        public override void Draw(Graphics gr)
        {
            if (!Visible || model.Symbol == null)
                return;
            var s = model.Symbol;
            DomPaint.Center(gr, $"{s.FormatPrice(model.CurrentBid)} / {s.FormatPrice(model.CurrentAsk)}  {s.FormatPrice(s.Last)}", settings.MainTextFont, DomPaint.Text(settings),
                new Rectangle(Rectangle.X, Rectangle.Y, Rectangle.Width, model.Tick_HeightPixel));
        }
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.VolumeMapRenderers
{
    /// <summary>The day's range as a bar (session low to high) with the last price marked.</summary>
    public class DayMapRenderer : ScalperRendererBase
    {
        private readonly ScalperGeneralSettings settings;
        private readonly Level2ModelBase model;

        public DayMapRenderer(ScalperGeneralSettings settings, Level2ModelBase model)
        {
            this.settings = settings;
            this.model = model;
        }

        public override void Draw(Graphics gr)
        {
            if (!Visible || model.Symbol == null)
                return;
            base.Draw(gr);
            double low = model.CurrentLow, high = model.CurrentHigh, last = model.Symbol.Last;
            if (double.IsNaN(low) || double.IsNaN(high) || high <= low)
                return;
            var bar = new Rectangle(Rectangle.X + 4, Rectangle.Y + Rectangle.Height / 2 - 3, Rectangle.Width - 8, 6);
            using (var brush = new SolidBrush(Color.FromArgb(80, DomPaint.Text(settings))))
                gr.FillRectangle(brush, bar);
            if (!double.IsNaN(last))
            {
                var x = bar.X + (int)((Math.Clamp(last, low, high) - low) / (high - low) * bar.Width);
                using var pen = new Pen(Application.Instance?.Themes?.SelectedTheme?.AccentColor ?? Color.Goldenrod, 2);
                gr.DrawLine(pen, x, Rectangle.Y + 2, x, Rectangle.Bottom - 2);
            }
        }
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Controls
{
    /// <summary>The ladder rows' background: bid rows and ask rows tinted by side, the grid lines between rows/columns.</summary>
    public class BackgroundRenderer : ScalperRendererBase
    {
        private readonly Level2ModelBase model;

        public List<ScalperColumnRendererBase> ColumnRenderers { get; set; }

        public BackgroundRenderer(Level2ModelBase model) => this.model = model;

        public override void Draw(Graphics gr)
        {
            if (!Visible || model.Items == null)
                return;
            var theme = Application.Instance?.Themes?.SelectedTheme;
            using var bid = new SolidBrush(Color.FromArgb(20, theme?.BuyColor ?? Color.SeaGreen));
            using var ask = new SolidBrush(Color.FromArgb(20, theme?.SellColor ?? Color.IndianRed));
            using var grid = new Pen(Color.FromArgb(40, Color.Gray));
            var items = model.Items.ToArray();
            for (var i = 0; i < items.Length; i++)
            {
                var y = Rectangle.Top + i * model.Tick_HeightPixel;
                if (y > Rectangle.Bottom)
                    break;
                if (items[i]?.Type == ScalperDataItemType.Bid && items[i].Size > 0)
                    gr.FillRectangle(bid, Rectangle.X, y, Rectangle.Width, model.Tick_HeightPixel);
                else if (items[i]?.Type == ScalperDataItemType.Ask && items[i].Size > 0)
                    gr.FillRectangle(ask, Rectangle.X, y, Rectangle.Width, model.Tick_HeightPixel);
                gr.DrawLine(grid, Rectangle.X, y + model.Tick_HeightPixel - 1, Rectangle.Right, y + model.Tick_HeightPixel - 1);
            }
            foreach (var column in ColumnRenderers?.Where(c => c.Visible) ?? Enumerable.Empty<ScalperColumnRendererBase>())
                gr.DrawLine(grid, column.Rectangle.Right - 1, Rectangle.Top, column.Rectangle.Right - 1, Rectangle.Bottom);
        }
    }
}
