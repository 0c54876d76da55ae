namespace TradingPlatform.BusinessLayer;

/// <summary>Modifier keys held with a key or a click.</summary>
[Flags]
public enum NativeModifierKeys
{
    None = 0,
    Alt = 1,
    Control = 2,
    Shift = 4,
    Windows = 8,

    Ctrl = Control,
}
