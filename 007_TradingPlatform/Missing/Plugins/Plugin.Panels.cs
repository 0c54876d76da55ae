namespace TradingPlatform.PresentationLayer.Plugins;

public abstract partial class Plugin
{
    /// <summary>The PluginInfo.CustomProperties key of a panel the user may create from the panel catalogue (the panels' GetInfo).</summary>
    public const string ALLOW_MANUAL_CREATION = "ALLOW_MANUAL_CREATION";
}
