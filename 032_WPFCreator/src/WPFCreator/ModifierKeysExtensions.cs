/*
 * Converts WPF modifier-key flags to the platform's NativeModifierKeys by testing Alt, Shift and
 * Control in turn and OR-ing in each flag that is set.
 */
using System.Windows.Input;

using TradingPlatform.BusinessLayer;

using ModifierKeys = System.Windows.Input.ModifierKeys;

namespace WPFCreator;

internal static class ModifierKeysExtensions
{
    public static NativeModifierKeys ToNative(this ModifierKeys key)
    {
        // WPF flags not tested here, such as Windows, are dropped, and None maps to None.
        var res = NativeModifierKeys.None;
        if (key.HasFlag(ModifierKeys.Alt))
            res |= NativeModifierKeys.Alt;
        if (key.HasFlag(ModifierKeys.Shift))
            res |= NativeModifierKeys.Shift;
        if (key.HasFlag(ModifierKeys.Control))
            res |= NativeModifierKeys.Control;
        return res;
    }
}
