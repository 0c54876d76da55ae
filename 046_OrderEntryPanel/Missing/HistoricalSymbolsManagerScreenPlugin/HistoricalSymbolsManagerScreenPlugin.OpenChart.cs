using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;

namespace HistoricalSymbolsManagerScreenPlugin
{
    public sealed partial class HistoricalSymbolsManagerScreenPlugin
    {
        /// <summary>"Open chart": a chart of the selected symbol with the selected row's aggregation, from its first stored date.</summary>
        private void OpenChartMenuItemClick(NativeMenuItem item)
        {
            if (this.SelectedHistoricalSymbol == null || this.table.SelectedItems.FirstOrDefault() is not AvaliableHistoryDataTableItem row)
                return;

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ChartPanel",
                Parameters = new PluginParameters("SYMBOL", this.SelectedHistoricalSymbol)
                    .Add("Aggregation", row.Aggregation)
                    .Add("From", row.DateHistoryInterval.From),
            });
        }
    }
}
