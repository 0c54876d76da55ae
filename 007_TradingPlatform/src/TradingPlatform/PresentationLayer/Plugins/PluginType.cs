namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Plugin type
    /// </summary>
    public enum PluginType
    {
        /// <summary>
        /// Unable to dock the plugin on the platform layer.
        /// </summary>
        Panel = 0,
        /// <summary>
        /// It can be placed on the platform layer, but also as a standalone window plugin, no restrictions to this style.
        /// Currently unused.
        /// </summary>
        Other = 1,
        Alert,
        Child,
        Custom,
        Dialog,
        FullScreen,
        GUI,
        Indicator,
        Inner,
        InnerPlugin,
        Modal,
        Native,
        Normal,
        OverlapWindow,
        Permanent,
        Plugin,
        ResizebleWindow,
        Screen,
        ToolWindow,
        Transparent,
        Utility,
        WINDOW,
        Window,
        Workspace,
    }
}
