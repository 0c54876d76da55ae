/*
 * Turns one application log event into a table row. A static list of seven column definitions
 * fixes the column order, and GetCellValue maps each column index to the matching field of the
 * wrapped event. The three date columns convert the event's UTC date to the platform's selected
 * time zone before formatting. The Time column uses this item's own TimeFormat, which the owning
 * panel sets and later updates.
 */
using System;
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace EventLogPanel
{
    class EventLogItem : TableItem
    {
        /// <summary>
        /// Every row shares this list. The position of each definition is the index that
        /// GetCellValue switches on: 0 Date/Time, 1 Type, 2 Event, 3 Message, 4 Connection name, 5
        /// Date, 6 Time. If entries are reordered, the switch and TIME_COLUMN_INDEX must change
        /// with them. Connection name, Date and Time start hidden.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>
        {
            new TableColumnDefinition(loc.key("Date/Time"), TableComparingType.ByDateTime, 70, true)
            {
                HeaderToolTip = loc.key("Date/Time when event happened"),
                MenuIndex = 0
            },
            new TableColumnDefinition(loc.key("Type"), TableComparingType.ByString, 70, true)
            {
                HeaderToolTip = loc.key("The type of the event"),
                AllowGrouping = true
            },
            new TableColumnDefinition(loc.key("Event"), TableComparingType.ByString, 70, true)
            {
                HeaderToolTip = loc.key("The action of the event")
            },
            new TableColumnDefinition(loc.key("Message"), TableComparingType.ByString, 70, true)
            {
                HeaderToolTip = loc.key("Detailed information of the event"),
                Width = 300,
            },
            new TableColumnDefinition(loc.key("Connection name"), TableComparingType.ByString, 70, true)
            {
                Visible = false,
                HeaderToolTip = loc.key("The name of connection")
            },
            new TableColumnDefinition(loc.key("Date"), TableComparingType.ByDateTime, 70, true)
            {
                HeaderToolTip = loc.key("Date when event happened"),
                Visible = false,
                MenuIndex = 1
            },
            new TableColumnDefinition(loc.key("Time"), TableComparingType.ByDateTime, 70, true)
            {
                HeaderToolTip = loc.key("Time when event happened"),
                Visible = false,
                MenuIndex = 2
            },
        };

        /// <summary>
        /// This must equal the position of the Time definition above. The panel uses it to attach
        /// the time-format settings to that column.
        /// </summary>
        internal const int TIME_COLUMN_INDEX = 6;

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;
        /// <summary>
        /// This is the format string for column 6. If it is null, DateTime.ToString falls back to
        /// the general format of the platform culture.
        /// </summary>
        public string TimeFormat { get; set; }


        /// <summary>
        /// The panel uses this only as its AssociatedTableItem. It carries no event.
        /// </summary>
        public EventLogItem() { }

        public EventLogItem(ApplicationLoggerEvent eventItem, string timeFormat)
        {
            this.DataObject = eventItem;
            this.TimeFormat = timeFormat;
        }

        /// <summary>
        /// Returns the raw value, used for DateTime or string comparison, together with its display
        /// text. Indexes outside 0–6 return (null, null). If only a raw value is set and text is
        /// requested, ToString fills in the text. For example, column 3 with the message
        /// "Connected" yields ("Connected", "Connected").
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            var eventItem = (ApplicationLoggerEvent)this.DataObject;
            string formattedValue = null;
            object value = null;

            switch (columnIndex)
            {
                case 0:
                    // All three date columns keep the converted DateTime as the raw value, so
                    // ByDateTime sorting works. They differ only in how the text is formatted.
                    DateTime dateTimeValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(eventItem.Date);
                    value = dateTimeValue;
                    formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(dateTimeValue);
                    break;
                case 1:
                    // The Type column shows the level's description text rather than the enum
                    // name.
                    value = eventItem.Type.GetDescription();
                    break;
                case 2:
                    value = eventItem.Event;
                    break;
                case 3:
                    value = eventItem.Message;
                    break;
                case 4:
                    value = eventItem.ConnectionName;
                    break;
                case 5:
                    DateTime dateValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(eventItem.Date);
                    value = dateValue;
                    formattedValue = Core.Instance.TimeUtils.GetFormatedDate(dateValue);
                    break;
                case 6:
                    DateTime timeValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(eventItem.Date);
                    value = timeValue;
                    formattedValue = timeValue.ToString(this.TimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    break;
            }

            // This step is skipped when RequireFormattedValue is false, so callers that need only
            // the raw value build no string.
            if(RequireFormattedValue && formattedValue == null && value != null)
                formattedValue = value.ToString();

            return (value, formattedValue);
        }
    }
}
