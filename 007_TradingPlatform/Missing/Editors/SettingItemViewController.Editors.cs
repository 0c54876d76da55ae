namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public abstract partial class SettingItemViewController
{
    /// <summary>The element an editor puts its inner controllers in (the hotkey list's custom hotkeys, the point
    /// editor's rows): its container.</summary>
    protected string sj => ContainerId;
}
