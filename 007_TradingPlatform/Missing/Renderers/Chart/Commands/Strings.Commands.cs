// Chart centre: the hidden string holder `Strings` the chart commands read (captions, plugin names and
// parameter keys; its texts are absent). The commands' own namespace holds it, so every command file finds the same
// holder: the members Plugins.Strings already holds are read from there, the others return a marker made from their
// own name; no text is guessed.
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands
{
    internal static class Strings
    {
        public static string ActivateOverlayCaption() => "{Strings.ActivateOverlayCaption}";
        public static string AddIndicatorCaption() => "{Strings.AddIndicatorCaption}";
        public static string AddOverlayCaption() => TradingPlatform.PresentationLayer.Plugins.Strings.AddOverlayCaption();
        public static string AllIndicatorsCaption() => "{Strings.AllIndicatorsCaption}";
        public static string AllOverlaysCaption() => "{Strings.AllOverlaysCaption}";
        public static string ArrangeWindowsCaption() => "{Strings.ArrangeWindowsCaption}";
        public static string CallbackKey() => TradingPlatform.PresentationLayer.Plugins.Strings.CallbackKey();
        public static string ChangeAggregationCaption() => "{Strings.ChangeAggregationCaption}";
        public static string ChartOverlayKey() => TradingPlatform.PresentationLayer.Plugins.Strings.ChartOverlayKey();
        public static string DuplicateCaption() => "{Strings.DuplicateCaption}";
        public static string ExportCaption() => "{Strings.ExportCaption}";
        public static string HelpCaption() => TradingPlatform.PresentationLayer.Plugins.Strings.HelpCaption();
        public static string HelpUrlPlaceholder() => TradingPlatform.PresentationLayer.Plugins.Strings.HelpUrlPlaceholder();
        public static string IndicatorRendererKey() => TradingPlatform.PresentationLayer.Plugins.Strings.IndicatorRendererKey();
        public static string IndicatorSettingsPluginName() => TradingPlatform.PresentationLayer.Plugins.Strings.IndicatorSettingsPluginName();
        public static string MoveToBeginCaption() => "{Strings.MoveToBeginCaption}";
        public static string OverlaySettingsPluginName() => TradingPlatform.PresentationLayer.Plugins.Strings.OverlaySettingsPluginName();
        public static string RemoveAllCaption() => "{Strings.RemoveAllCaption}";
        public static string RemoveCaption() => "{Strings.RemoveCaption}";
        public static string SettingsCaption() => TradingPlatform.PresentationLayer.Plugins.Strings.SettingsCaption();
        public static string ShowAsWindowKey() => TradingPlatform.PresentationLayer.Plugins.Strings.ShowAsWindowKey();
        public static string ShowOrdersCaption() => "{Strings.ShowOrdersCaption}";
        public static string ShowPositionsCaption() => "{Strings.ShowPositionsCaption}";
        public static string ShowTradesCaption() => "{Strings.ShowTradesCaption}";
        public static string SourceCodeCaption() => TradingPlatform.PresentationLayer.Plugins.Strings.SourceCodeCaption();
        public static string SourceCodeUrlPlaceholder() => TradingPlatform.PresentationLayer.Plugins.Strings.SourceCodeUrlPlaceholder();
        public static string SymbolLookupPluginName() => TradingPlatform.PresentationLayer.Plugins.Strings.SymbolLookupPluginName();
        public static string SymbolLookupTextKey() => TradingPlatform.PresentationLayer.Plugins.Strings.SymbolLookupTextKey();
        public static string TitleKey() => TradingPlatform.PresentationLayer.Plugins.Strings.TitleKey();
        public static string TitleSeparator() => TradingPlatform.PresentationLayer.Plugins.Strings.TitleSeparator();
        public static string VisibilityCaption() => "{Strings.VisibilityCaption}";
        public static string WindowPositionKey() => TradingPlatform.PresentationLayer.Plugins.Strings.WindowPositionKey();
    }
}
