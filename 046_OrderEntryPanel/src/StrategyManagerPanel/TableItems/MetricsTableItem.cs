/*
 * Shows one strategy metric as a two-column table row, name then value. Both cells return the same
 * string as raw value and display text. Because the Value column compares as String, numbers sort
 * as text, so "10" comes before "9".
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;


namespace StrategyManagerPanel.TableItems
{
  internal sealed class MetricsTableItem : TableItem
  {
    public const int NAME_COLUMN_INDEX = 0;
    public const int VALUE_COLUMN_INDEX = 1;

    /// <summary>
    /// Set only by the StrategyMetric constructor; the parameterless constructor leaves it null.
    /// </summary>
    private readonly StrategyMetric metric;

    public MetricsTableItem()
    {

    }
    public MetricsTableItem(StrategyMetric metric) : this()
    {
      this.metric = metric;
    }

    /// <summary>
    /// Column order must match NAME_COLUMN_INDEX and VALUE_COLUMN_INDEX, which GetCellValue
    /// switches on.
    /// </summary>
    public override List<TableColumnDefinition> ColumnsDefinition => new()
    {
      new TableColumnDefinition(loc.key("Metric"), TableComparingType.String, defaultWidth: 70, showFilter: true, showHeader: false),
      new TableColumnDefinition(loc.key("Value"), TableComparingType.String, defaultWidth: 70, showFilter: true, showHeader: false),
    };

    public override (object? value, string? formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
    {
#nullable disable
      object value = null;
      string formattedValue = null;
#nullable enable
      // Any other column index falls through and yields (null, null).
      switch (columnIndex)
      {
        case NAME_COLUMN_INDEX:
          value = metric.Name;
          formattedValue = metric.Name;
          break;
        case VALUE_COLUMN_INDEX:
          value = metric.FormattedValue;
          formattedValue = metric.FormattedValue;
          break;
      }

      return (value, formattedValue);
    }
  }
}
