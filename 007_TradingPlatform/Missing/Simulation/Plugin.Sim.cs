namespace TradingPlatform.PresentationLayer.Plugins;

public abstract partial class Plugin
{
    /// <summary>Shows the panel's settings at the named group (046's Trading Simulator panel names it its category).</summary>
    protected void ShowPanelSettings(string category) => this.ShowPanelSettings(group: category, customizable: null);
}
