// Chart centre: the hidden holder of the drawing-removal confirmation's setting keys and texts the chart's
// removal request reads (CDrawingToolsExtensions.*); its strings are absent, so each is a marker made from its name.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static class CDrawingToolsExtensions
    {
        public const string RemoveSettingsKey = "{CDrawingToolsExtensions.RemoveSettingsKey}";
        public const string RemoveConfirmationSettingsKey = "{CDrawingToolsExtensions.RemoveConfirmationSettingsKey}";
        public const string RemoveAlertSettingsKey = "{CDrawingToolsExtensions.RemoveAlertSettingsKey}";
        public const string RemoveConfirmationText = "{CDrawingToolsExtensions.RemoveConfirmationText}";
        public const string RemoveConfirmationText_Shortcut = "{CDrawingToolsExtensions.RemoveConfirmationText_Shortcut}";
        public const string RemoveAlertText = "{CDrawingToolsExtensions.RemoveAlertText}";
    }
}
