// Chart centre: the chart menu's pieces its builder (GetDefaultChartMenu) calls, written from it: the
// order-entry item, the range items (they carry the chart), the futures rollover to a sibling contract.
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart
    {
        /// <summary>The order-entry item: shows or hides the chart's quick order entry.</summary>
        public NativeMenuItem CreateOrderEntryMenuItem()
            => new ShowQuickOrderEntryChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic);

        /// <summary>Orders the contracts offered for rollover: usable ones first, then by expiration.</summary>
        public void SortByState(List<Symbol> symbols)
        {
            var sorted = symbols.OrderBy(s => s.State == BusinessObjectState.Fine ? 0 : 1).ThenBy(s => s.ExpirationDate).ToList();
            symbols.Clear();
            symbols.AddRange(sorted);
        }

        /// <summary>A rollover item was clicked: the chart moves to the contract of that name with the same root.</summary>
        public void SymbolRolloverMenuAction(object sender, EventArgs e)
        {
            if (sender is not NativeMenuItem item || this.Instrument == null)
                return;

            var baseSymbol = this.Instrument.BaseSymbol;
            var symbol = Core.Instance.Symbols.FirstOrDefault(s => s.IsContractAddInfoAvailable && s.ContractAddInfo.BaseSymbol == baseSymbol && s.Name == item.Text);
            if (symbol != null && symbol != this.Instrument)
                this.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Symbol), symbol);
        }
    }

    /// <summary>A chart menu item whose click handler gets the item itself as sender (with its chart, where set).</summary>
    public class ChartMenuSenderItem : NativeMenuItem
    {
        public ChartMenuSenderItem(string text, EventHandler click)
        {
            this.Text = text;
            this.Action = item => click?.Invoke(item, EventArgs.Empty);
        }

        public Chart Chart { get; set; }

        /// <summary>Shows the chart over that range.</summary>
        public void ChangeDataRange(DateTime start, DateTime end)
            => this.Chart?.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Range), new DateTimeRange(start, end));
    }
}
