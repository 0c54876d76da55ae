namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// One condition of a table alert's filter: a column (at a row offset) compared by ConditionType with a value, or with
/// a second column when Column2 is set. Written from its callers (Table.GetAletrsData, the table filter editors).
/// </summary>
public class ConditionItem
{
    public ColumnBaseInformation Column { get; set; }
    public int Column1Offset { get; set; }
    public ColumnBaseInformation Column2 { get; set; }
    public int Column2Offset { get; set; }
    public TableConditionType ConditionType { get; set; }
    public object ConditionValue { get; set; }
}
