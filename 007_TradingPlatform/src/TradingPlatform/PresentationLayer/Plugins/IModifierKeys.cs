using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Exposes the cached modifier-key state; enable CacheModifierKeysOnDraw to refresh that cache
    /// when the control is rendered.
    /// </summary>
    public interface IModifierKeys
    {
        /// <summary>
        /// Return state of modifier keys from cache.
        /// </summary>
        NativeModifierKeys ModifierKeys { get; }

        /// <summary>
        /// Enable this feature to store a more accurate actual state of modifier keys
        /// (Shift/Ctrl/Alt) when the control is rendered.
        /// </summary>
        bool CacheModifierKeysOnDraw { get; set; }
    }
}
