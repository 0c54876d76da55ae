/*
 * Signature for handling a mouse event and modifier keys outside the table; it returns a bool.
 */
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public delegate bool TableExternalMouseWheelProcessing(BusinessLayer.Native.NativeMouseEventArgs e, IModifierKeys keys);
}
