namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Handler of native menu item actions.
    /// </summary>
    public delegate void NativeMenuItemHandler(NativeMenuItem item);
}
