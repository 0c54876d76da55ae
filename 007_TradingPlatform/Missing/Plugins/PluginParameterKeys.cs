namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>The keys of PluginParameters under the holder name the settings screen uses (the same keys).</summary>
public static class PluginParameterKeys
{
    public const string PARAMETER = PluginParameters.PARAMETER;
    public const string TITLE = PluginParameters.TITLE;
    public const string ICUSTOMIZABLE = PluginParameters.ICUSTOMIZABLE;
    /// <summary>The command a settings screen runs on its settings (given by who opens it).</summary>
    public const string COMMAND = "COMMAND";
}
