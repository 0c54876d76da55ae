namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder PluginHtmlElements (its texts are absent): each member is a marker made from its name.</summary>
    internal static class PluginHtmlElements
    {
        public const string ActionButton = "{PluginHtmlElements.ActionButton}";
        public const string ClickEvent = "{PluginHtmlElements.ClickEvent}";
        public const string CloseButton = "{PluginHtmlElements.CloseButton}";
        public const string FocusedClass = "{PluginHtmlElements.FocusedClass}";
        public const string FocusedInputSelector = "{PluginHtmlElements.FocusedInputSelector}";
        public const string HandlerContext = "{PluginHtmlElements.HandlerContext}";
        public const string HiddenHeaderClass = "{PluginHtmlElements.HiddenHeaderClass}";
        public const string HiddenValue = "{PluginHtmlElements.HiddenValue}";
        public const string HoverClass = "{PluginHtmlElements.HoverClass}";
        public const string InputElementsSelector = "{PluginHtmlElements.InputElementsSelector}";
        public const string MappedLabel = "{PluginHtmlElements.MappedLabel}";
        public const string MaximizeButton = "{PluginHtmlElements.MaximizeButton}";
        public const string MaximizeClass = "{PluginHtmlElements.MaximizeClass}";
        public const string MinimizeButton = "{PluginHtmlElements.MinimizeButton}";
        public const string PanelElement = "{PluginHtmlElements.PanelElement}";
        public const string RestoreClass = "{PluginHtmlElements.RestoreClass}";
        public const string SimulatedLabel = "{PluginHtmlElements.SimulatedLabel}";
        public const string VisibleValue = "{PluginHtmlElements.VisibleValue}";
        public const string WindowHeight = "{PluginHtmlElements.WindowHeight}";
        public const string WindowTitleText = "{PluginHtmlElements.WindowTitleText}";
        public const string WindowWidth = "{PluginHtmlElements.WindowWidth}";
    }
}
