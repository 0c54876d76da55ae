/*
 * Shows one logger event as a two-column table row, time then message. GetCellValue returns a raw
 * value, which the table can sort on, together with a display string. The time column keeps
 * Log.Date as its raw value but displays it converted from UTC to the selected time zone.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace StrategyManagerPanel.TableItems
{
  internal sealed class LogTableItem : TableItem
  {
    public const int TIME_COLUMN_INDEX = 0;
    public const int MESSAGE_COLUMN_INDEX = 1;

    public LoggerEvent Log { get; private set; }

    /// <summary>
    /// Leaves Log unset; the LoggerEvent constructor chains here and then assigns it.
    /// </summary>
    public LogTableItem()
    {

    }

    public LogTableItem(LoggerEvent log) : this()
    {
      Log = log;
    }

    /// <summary>
    /// A new list is built on each access, and its order must match TIME_COLUMN_INDEX and
    /// MESSAGE_COLUMN_INDEX because GetCellValue switches on those positions.
    /// </summary>
    public override List<TableColumnDefinition> ColumnsDefinition => new()
    {
      new TableColumnDefinition(loc.key("Time"), TableComparingType.SortableDateTime, defaultWidth: 70, showFilter: true, showHeader: false) { Width = 12 },
      new TableColumnDefinition(loc.key("Message"), TableComparingType.String, defaultWidth: 70, showFilter: true, showHeader: false),
    };

    public override (object? value, string? formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
    {
#nullable disable
      object value = null;
      string formattedValue = null;
#nullable enable
      // A column index other than 0 or 1 matches no case and returns (null, null).
      switch (columnIndex)
      {
        case TIME_COLUMN_INDEX:
          value = Log.Date;
          formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Log.Date));
          break;
        case MESSAGE_COLUMN_INDEX:
          value = Log.Event;
          formattedValue = Log.Event;
          break;
      }
      
      return (value, formattedValue);
    }
  }
}
