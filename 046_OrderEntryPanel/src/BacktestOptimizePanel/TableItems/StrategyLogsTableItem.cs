/*
 * Presents one logger event as a row with time, type and message columns. Values are taken
 * straight from the event, and the time is converted into the selected time zone for display.
 */
namespace BacktestOptimizePanel.TableItems
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    internal sealed class StrategyLogsTableItem : TableItem
    {
        /// <summary>
        /// Static and shared by all log rows. The widths 20, 10 and 90 give the message most of the
        /// space, and the order fixes indices 0 to 2 in GetCellValue.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition(loc.key("Time"), TableComparingType.DateTime, 20, true),
            new TableColumnDefinition(loc.key("Type"), TableComparingType.Text, 10, true),
            new TableColumnDefinition(loc.key("Message"), TableComparingType.Text, 90, true)
        };
        private readonly LoggerEvent loggerEvent;

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        public StrategyLogsTableItem()
        {
        }

        public StrategyLogsTableItem(LoggerEvent loggerEvent)
        {
            this.loggerEvent = loggerEvent;
        }

        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string fvalue = null;
            object value = null;

            switch (columnIndex)
            {
                case 0:
                    // The date stays raw for DateTime comparison; only the text is converted from
                    // UTC.
                    value = this.loggerEvent.Date;
                    fvalue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.loggerEvent.Date));
                    break;
                case 1:
                    // Type and message get no formatted text here, so they fall back to
                    // value.ToString() below when formatted text is requested.
                    value = this.loggerEvent.Type;
                    break;
                case 2:
                    value = this.loggerEvent.Event;
                    break;
            }

            if (RequireFormattedValue && fvalue == null && (value != null))
            {
                fvalue = value.ToString();
            }

            return (value, fvalue);
        }
    }
}
