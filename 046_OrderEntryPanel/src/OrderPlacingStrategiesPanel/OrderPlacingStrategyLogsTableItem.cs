/*
 * Shows one logger event as a table row with three columns: time, type and message. GetCellValue
 * maps a column index to a raw value and a display string. Only the time column gets its own
 * format; the other columns fall back to ToString. The column list is static, so every row shares
 * it.
 */
using System.Collections.Generic;
using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrderPlacingStrategiesPanel
{
    internal sealed class OrderPlacingStrategyLogsTableItem : TableItem
    {
        /// <summary>
        /// The order of these definitions sets the column indexes that GetCellValue switches on: 0
        /// is time, 1 is type and 2 is message.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition (loc.key ("Time"), TableComparingType.DateTime, 20, true),
            new TableColumnDefinition (loc.key ("Type"), TableComparingType.String, 10, true),
            new TableColumnDefinition (loc.key ("Message"), TableComparingType.String, 90, true)
        };

        private readonly LoggerEvent loggerEvent;

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Chains to the other constructor with null, so the row has no event behind it.
        /// </summary>
        public OrderPlacingStrategyLogsTableItem()
            : this(null)
        {
        }

        public OrderPlacingStrategyLogsTableItem(LoggerEvent loggerEvent)
            : base()
        {
            this.loggerEvent = loggerEvent;
        }

        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            object value = null;

            switch (columnIndex)
            {
                case 0:
                    value = this.loggerEvent.Date;
                    // The raw value keeps the UTC date so that sorting compares it directly. The
                    // display string is converted to the selected time zone and printed with the
                    // general "G" pattern in the UI culture.
                    formattedValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.loggerEvent.Date).ToString("G", CultureInfo.DefaultThreadCurrentUICulture);
                    break;
                case 1:
                    value = this.loggerEvent.Type;
                    break;
                case 2:
                    value = this.loggerEvent.Event;
                    break;
            }

            // The display string is only built when the caller asks for it. An index outside 0–2
            // leaves both parts null and returns (null, null).
            if (RequireFormattedValue && formattedValue == null && value != null)
            {
                formattedValue = value.ToString();
            }

            return (value, formattedValue);
        }
    }
}
