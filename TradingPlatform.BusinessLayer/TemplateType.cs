namespace TradingPlatform.BusinessLayer;

/// <summary>What a settings template is for.</summary>
public enum TemplateType
{
    Template,
    Indicator,
    Strategy,
    Chart,
    Tool,
    Drawing,
    TableCell,
    TableHeader,
    TableHeaderCell,
    TableRow,
    Volume,
    MvcDrawingTool = Drawing, // the chart alert lines' name for their drawing-tool template
}
