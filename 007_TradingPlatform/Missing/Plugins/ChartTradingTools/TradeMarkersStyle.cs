// The style of the user's trade markers on the chart (shown or not, marker type and size, billets, the line joining a
// position's trades, drawn under the bars or not) is Plugins/ChartTradingTools' ChartTradingToolsDrawableItem; the
// trading-tools renderer names it UserTradeTradingToolStyle and hooks its NeedUpdate (raised when its settings set
// Visible, true when the user did) under the names below. Its marker type is the trade markers' Icon/Text kind.
global using UserTradeTradingToolStyle = TradingPlatform.PresentationLayer.Plugins.ChartTradingTools.ChartTradingToolsDrawableItem;
global using MarkerIconType = 넎.넎넌.MarkerType;

namespace TradingPlatform.PresentationLayer.Plugins.ChartTradingTools;

internal partial class ChartTradingToolsDrawableItem
{
    internal void AddVisibleChangedHandler(System.Action<bool> handler) => NeedUpdate += handler;

    internal void RemoveVisibleChangedHandler(System.Action<bool> handler) => NeedUpdate -= handler;
}

/// <summary>Absent: hands out the family of the chart's icons font (the font set loads it from its chart icons file).</summary>
internal static class ChartIconsProvider
{
    public static System.Drawing.FontFamily GetIconsFontFamily() => Resources.Fonts.ChartIconsFont12.FontFamily;
}
