/*
 * Answers platform key-state queries by converting the NativeKey to a WPF Key and asking WPF's
 * Keyboard class, through one lazily created shared instance.
 */
using System.Windows.Interop;
using System.Windows.Input;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

using Key = System.Windows.Input.Key;

namespace WPFCreator;
internal class WPFKeyboard : INativeKeyboard
{
    private static WPFKeyboard instance;
    public static WPFKeyboard Instance
    {
        get
        {
            instance ??= new WPFKeyboard();
            return instance;
        }
    }

    public bool IsKeyDown(NativeKey key)
        => Keyboard.IsKeyDown(key.ToWpf());
}
