/*
 * Reports whether a given NativeKey is currently held down.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    public interface INativeKeyboard
    {
        bool IsKeyDown(NativeKey key);
    }
}
