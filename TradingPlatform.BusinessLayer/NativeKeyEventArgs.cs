namespace TradingPlatform.BusinessLayer;

/// <summary>A key pressed or released in a host window, with the modifiers held.</summary>
public class NativeKeyEventArgs : EventArgs
{
    public NativeKey Key { get; }
    public NativeModifierKeys Modifiers { get; }
    public bool Handled { get; set; }

    /// <summary>Whether the key is held down and this is its repeat.</summary>
    public bool IsRepeated { get; set; }

    public NativeKeyEventArgs(NativeKey key, NativeModifierKeys modifiers = NativeModifierKeys.None)
    {
        this.Key = key;
        this.Modifiers = modifiers;
    }

    public override string ToString() => this.Modifiers == NativeModifierKeys.None ? this.Key.ToString() : $"{this.Modifiers}+{this.Key}";
}
