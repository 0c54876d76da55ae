namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to theme changed function.
    /// </summary>
    public interface IThemeChanged
    {
        /// <summary>
        /// Called when a theme has changed. You can override this method to refresh the control.
        /// </summary>
        void OnThemeChanged();
    }
}
