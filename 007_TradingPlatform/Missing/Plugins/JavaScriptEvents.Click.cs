namespace TradingPlatform.PresentationLayer.Plugins;

public static partial class JavaScriptEvents
{
    /// <summary>The click event under the name the control center's status bar and time-sync icon use.</summary>
    public const string Click = ON_CLICK;
}

/// <summary>What an element event hands its handler (AddEventHandler's valueSource): the element's value.</summary>
public static class JavaScriptEventProperties
{
    public const string Value = "value";
}
