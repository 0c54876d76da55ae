// Chart centre: stand-ins for the hidden string holders the chart's core files read (their texts are
// absent): each member returns a marker made from its own name; no text is guessed.
internal static class Category
{
    public const string ChartWindowTextMenu = "{Category.ChartWindowTextMenu}";
}

internal static class UiConstant
{
    public const string ChartContextMenu = "{UiConstant.ChartContextMenu}";
    public const string CannotLoadOverlayTryAgainLater = "{UiConstant.CannotLoadOverlayTryAgainLater}";
}

internal static class ConstantStrings
{
    public const string IQFeedSupportedLoc = "{ConstantStrings.IQFeedSupportedLoc}";
}

internal static class TemplateName
{
    public const string SetupIndicatorProperties = "{TemplateName.SetupIndicatorProperties}";
    public const string ChartIndicatorRenderer = "{TemplateName.ChartIndicatorRenderer}";
    public const string Caption = "{TemplateName.Caption}";
}

internal static class CommandNames
{
    public const string Parameters = "{CommandNames.Parameters}";
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The chart window's header buttons whose tooltips are localized under their names.</summary>
    public enum ChartWindowTextEnum
    {
        Minimize,
        Normalize,
        Decrease,
        Increase,
    }
}

/// <summary>The columns of a chart series' data the info window reads (a series' GetValue level is a PriceType).</summary>
internal static class PlotIndicies
{
    public const int PRICE = (int)TradingPlatform.BusinessLayer.PriceType.High;
    public const int PRICE_LOW = (int)TradingPlatform.BusinessLayer.PriceType.Low;
}
