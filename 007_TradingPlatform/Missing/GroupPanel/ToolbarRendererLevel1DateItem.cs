namespace TradingPlatform.PresentationLayer.Renderers.Level1Bar;

/// <summary>
/// The level-1 bar's date/time item (Level1BarManager: "Time", "Current time", items of Level1BarItemType.DateTime):
/// a level-1 item whose RequestValue gives a DateTime and its formatted text.
/// </summary>
public class ToolbarRendererLevel1DateItem : ToolbarRendererLevel1Item
{
}
