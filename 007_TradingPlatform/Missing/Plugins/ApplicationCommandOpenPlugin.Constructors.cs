namespace TradingPlatform.PresentationLayer.Plugins;

public partial class ApplicationCommandOpenPlugin
{
    public ApplicationCommandOpenPlugin()
    { }

    /// <summary>The command to open the named plugin with these parameters, marked (one window per marker).</summary>
    public ApplicationCommandOpenPlugin(string name, PluginParameters parameters = null, string marker = null)
    {
        this.Name = name;
        this.Parameters = parameters;
        this.Marker = marker;
    }
}
