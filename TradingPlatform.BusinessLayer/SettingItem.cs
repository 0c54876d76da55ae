using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// One named setting of a customizable object (a vendor's connection, a strategy, an indicator...). Settings travel
/// between processes as protobuf: each kind carries its value in a typed member of its own.
/// </summary>
[ProtoContract]
[ProtoInclude(100, typeof(SettingItemInteger))]
[ProtoInclude(101, typeof(SettingItemDouble))]
[ProtoInclude(102, typeof(SettingItemString))]
[ProtoInclude(103, typeof(SettingItemBoolean))]
[ProtoInclude(104, typeof(SettingItemDateTime))]
[ProtoInclude(105, typeof(SettingItemSelectorLocalized))]
[ProtoInclude(106, typeof(SettingItemTimeZone))]
[ProtoInclude(107, typeof(SettingItemSymbol))]
[ProtoInclude(108, typeof(SettingItemAccount))]
[ProtoInclude(109, typeof(SettingItemGroup))]
[ProtoInclude(110, typeof(SettingItemObject))]
public abstract partial class SettingItem
{
    [ProtoMember(1)]
    public string Name { get; set; }

    [ProtoMember(2)]
    public string Text { get; set; }

    [ProtoMember(3)]
    public int SortIndex { get; set; }

    /// <summary>The setting's value; each kind keeps it in its own type (a kind without one keeps it here).</summary>
    public virtual object Value
    {
        get => this.valueBase;
        set
        {
            if (!this.IsValueTypeValid(value))
                return;
            var old = this.valueBase;
            this.valueBase = value;
            this.OnValueChanged(old, value);
        }
    }
    private object valueBase;

    public event EventHandler<SettingItemValueChangedEventArgs> ValueChanged;

    protected SettingItem()
    { }

    protected SettingItem(string name, int sortIndex = 0)
    {
        this.Name = name;
        this.Text = name;
        this.SortIndex = sortIndex;
    }

    protected void OnValueChanged(object oldValue, object newValue)
    {
        if (!Equals(oldValue, newValue))
        {
            this.ValueChanged?.Invoke(this, new SettingItemValueChangedEventArgs(this, oldValue, newValue));
            this.OnPropertyChanged(nameof(this.Value));
        }
    }

    public override string ToString() => $"{this.Name}: {this.Value}";
}

public sealed class SettingItemValueChangedEventArgs : EventArgs
{
    public SettingItem Item { get; }
    public object OldValue { get; }
    public object NewValue { get; }

    public SettingItemValueChangedEventArgs(SettingItem item, object oldValue, object newValue)
    {
        this.Item = item;
        this.OldValue = oldValue;
        this.NewValue = newValue;
    }
}
