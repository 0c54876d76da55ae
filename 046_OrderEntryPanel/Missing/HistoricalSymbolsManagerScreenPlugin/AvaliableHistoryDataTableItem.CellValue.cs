using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace HistoricalSymbolsManagerScreenPlugin
{
    /// <summary>The cells of a stored-history row: its kind (aggregation), first and last date and, once counted, its points.</summary>
    internal sealed partial class AvaliableHistoryDataTableItem
    {
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            object value = null;
            string formatted = null;
            switch (columnIndex)
            {
                case 0:
                    value = this.Aggregation?.ToString();
                    break;
                case 1:
                case 2:
                    if (this.DateHistoryInterval.IsEmpty)
                        break;
                    var date = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(columnIndex == 1 ? this.DateHistoryInterval.From : this.DateHistoryInterval.To);
                    value = date;
                    formatted = Core.Instance.TimeUtils.GetFormatedDateTime(date);
                    break;
                case 3:
                    value = this.barsCount;
                    break;
            }

            if (RequireFormattedValue && formatted == null)
                formatted = value?.ToString() ?? string.Empty;
            return (value, formatted);
        }
    }
}
