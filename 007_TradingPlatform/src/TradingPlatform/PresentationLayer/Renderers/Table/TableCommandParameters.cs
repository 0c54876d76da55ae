/*
 * Bundles the table, an optional row and an optional argument for a table command.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public record TableCommandParameters(Table Table, TableRow Row = null, object Arg = null);
}
