namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide to localizable.
    /// </summary>
    public interface ILocalizable
    {
        /// <summary>
        /// This method is called for localize name control components.
        /// </summary>
        void Localize();
    }
}
