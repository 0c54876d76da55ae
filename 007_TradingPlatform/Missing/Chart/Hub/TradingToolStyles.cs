// Chart centre (h/charta): the styles of the chart's trading overlay that the trading-tools renderer creates and no
// file of the repository defines: positions (TradeStyle: now the repository's P&L plate style, joined in Missing/ChartTrading, h/position), orders (OrderTradeStyle: buy/sell plates, the offset of
// the order buttons: now the repository's 냣.OrderTradingToolStyle, joined in Missing/ChartTrading) and the user's trades (markers, their connecting line); built on the SL/TP style that is there.
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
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
