namespace TradingPlatform.PresentationLayer.Plugins;

public partial class PluginParameters
{
    // Keys the plugin code passes that the class lacked (each key is its own name, as the other keys are).
    public const string CustomModel = "CustomModel";
    public const string Window = "Window";
}

/// <summary>Which window of a plugin to open (its main window or its settings).</summary>
public enum PluginWindow
{
    Main,
    Settings,
}

public partial class PluginParameters
{
    /// <summary>Adds the window to open under the key and returns these parameters (for building them in one expression).</summary>
    public PluginParameters Add(string key, PluginWindow window)
    {
        this[key] = window;
        return this;
    }
}
