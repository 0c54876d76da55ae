namespace TradingPlatform.PresentationLayer
{
    /// <summary>The handler SettingsManager keeps for a renamed workspaces folder (created at start; nothing in the
    /// repository subscribes to it).</summary>
    internal sealed class ValueChangedHandler
    {
    }
}
