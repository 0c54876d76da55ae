// Missing from the repository: the part hands WPF keys to 007's key events and asks WPF about 007's keys. The core's
// NativeKey names the keys as WPF does, so each converts by name (a key with no counterpart is None).
using System.Windows.Input;
using TradingPlatform.BusinessLayer;

namespace WPFCreator;

internal static class KeyExtensions
{
    public static NativeKey ToNative(this Key key)
        => Enum.TryParse(key.ToString(), out NativeKey native) ? native : NativeKey.None;

    public static Key ToWpf(this NativeKey key)
        => Enum.TryParse(key.ToString(), out Key wpf) ? wpf : Key.None;
}
