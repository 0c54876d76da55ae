/*
 * Table row for one copy-trading log event, showing the time, connection name, message text and an
 * action label. The event is kept in a field for cell lookups and also set as DataObject for the
 * table. All rows share one static list of column definitions, and its order must match the index
 * constants.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;


namespace LocalCopyTradingPanel.Misc;

public class LocalCopyTradingLogTableItem : TableItem
{
    private readonly LocalCopyTradingLoggerEvent loggerEvent;

    private const int TIME_COLUMN_INDEX = 0;
    private const int CONNECTION_COLUMN_INDEX = 1;
    private const int MESSAGE_COLUMN_INDEX = 2;
    /// <summary>
    /// Internal, unlike the other indices, so code elsewhere in the assembly can refer to the
    /// action column.
    /// </summary>
    internal const int OPEN_OE_COLUMN_INDEX = 3;

    public override List<TableColumnDefinition> ColumnsDefinition => columnDefinitions;


    /// <summary>
    /// Leaves the event unset. Only rows built with an event can answer GetCellValue for the four
    /// known columns.
    /// </summary>
    public LocalCopyTradingLogTableItem()
    {

    }

    public LocalCopyTradingLogTableItem(LocalCopyTradingLoggerEvent loggerEvent): this()
    {
        this.loggerEvent = loggerEvent;
        DataObject = loggerEvent;
    }

    public override (dynamic value, string formatted) GetCellValue(int columnIndex, bool requireFormattedValue = true, bool showUnit = true)
    {
        string formattedValue = null;

        // Time is converted from UTC to the user's selected time zone. The action cell holds the
        // "Open OE" label only when the event carries order request parameters, and an empty
        // string otherwise. Any other index yields null.
        dynamic value = columnIndex switch
        {
            TIME_COLUMN_INDEX => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(loggerEvent.Date),
            CONNECTION_COLUMN_INDEX => loggerEvent.ConnectionName,
            MESSAGE_COLUMN_INDEX => loggerEvent.Event,
            OPEN_OE_COLUMN_INDEX => ((loggerEvent.OrderRequestParameters is null) ? string.Empty : loc._("Open OE")),
            _ => null
        };

        if (requireFormattedValue)
        {
            // A null value is formatted as "N/A", while an empty action label stays empty.
            formattedValue = value?.ToString() ?? "N/A";
        }

        return (value, formattedValue);
    }

    #region Addition ColumnDefinition

    /// <summary>
    /// The four definitions follow indices 0 to 3. Message sets no Width, unlike the others.
    /// </summary>
    private static readonly List<TableColumnDefinition> columnDefinitions =
        [
            new(loc.key("Time"), TableComparingType.Date, 70, true)
            {
                Width = 30
            },
            new(loc.key("Connection"), TableComparingType.String, 70, true)
            {
                Width = 30
            },
            new(loc.key("Message"), TableComparingType.String, 70, true),
            new(loc.key("Action"), TableComparingType.String, 70, true)
            {
                Width = 15
            }
        ];

    #endregion Addition ColumnDefinition
}
