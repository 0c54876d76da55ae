// Chart centre (h/charta): the styles of the chart's trading overlay that the trading-tools renderer creates and no
// file of the repository defines: positions (TradeStyle), orders (OrderTradeStyle: buy/sell plates, the offset of
// the order buttons) and the user's trades (markers, their connecting line); built on the SL/TP style that is there.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The style of the position plates.</summary>
    public class TradeStyle : SlTpTradingToolStyle
    {
        public TradeStyle(IChartTradingToolsFontsProvider fontsProvider)
            : base(fontsProvider)
        {
            this.Visible = true;
        }
    }

    /// <summary>The style of the order plates: the buy and sell plates and texts, and where the order buttons sit
    /// (percent of the window's width from the right).</summary>
    public class OrderTradeStyle : SlTpTradingToolStyle
    {
        public OrderTradeStyle(IChartTradingToolsFontsProvider fontsProvider, string name)
            : base(fontsProvider)
        {
            this.Name = name;
            this.Visible = true;
            this.OnThemeChanged();
        }

        internal ColorResource BuyPlateStyle { get; } = new ColorResource { Color = Color.FromArgb(38, 166, 154) };

        internal ColorResource BuyPlateTextStyle { get; } = new ColorResource { Color = Color.White };

        internal ColorResource SellPlateStyle { get; } = new ColorResource { Color = Color.FromArgb(239, 83, 80) };

        internal ColorResource SellPlateTextStyle { get; } = new ColorResource { Color = Color.White };

        public double OffsetPercentage { get; set; } = 10;
    }

    /// <summary>The style of the user's trade markers: shown or not, their billets, the line joining a position's
    /// trades, and whether they are drawn under the bars.</summary>
    public class UserTradeTradingToolStyle : SlTpTradingToolStyle
    {
        private event Action<bool> visibleChanged;

        public UserTradeTradingToolStyle(IChartTradingToolsFontsProvider fontsProvider)
            : base(fontsProvider)
        {
        }

        public new bool Visible
        {
            get => base.Visible;
            set
            {
                if (base.Visible == value)
                    return;
                base.Visible = value;
                this.visibleChanged?.Invoke(value);
            }
        }

        public bool ShowTradeBillets { get; set; } = true;

        public bool IsBackground { get; set; }

        public bool IsLineHidden { get; set; }

        public Pen LinePen { get; set; } = new Pen(Color.Gray, 1) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dash };

        public void AddVisibleChangedHandler(Action<bool> handler) => this.visibleChanged += handler;

        public void RemoveVisibleChangedHandler(Action<bool> handler) => this.visibleChanged -= handler;
    }
}
