using System.Runtime.CompilerServices;

namespace TradingPlatform.BusinessLayer;

public abstract partial class SettingItem
{
    /// <summary>A setting like the given one: its name, caption, place and value (046's quick buttons setting copies itself so).</summary>
    protected SettingItem(SettingItem origin)
        : this(origin?.Name, origin?.SortIndex ?? 0)
    {
        if (origin == null)
            return;
        this.Text = origin.Text;
        this.valueBase = origin.valueBase;
        this.Group = origin.Group;
        this.VisualGroup = origin.VisualGroup;
        this.VisibilityMode = origin.VisibilityMode;
    }

    /// <summary>Stores a property of the setting and tells its editors where it changed.</summary>
    protected bool SetValue<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
    {
        if (EqualityComparer<T>.Default.Equals(field, value))
            return false;
        field = value;
        this.OnPropertyChanged(propertyName);
        return true;
    }

    /// <summary>Sets the value as coming from that source (e.g. the user), so its listeners can tell.</summary>
    public void SetValueWithReason(object value, SettingItemValueChangingReason reason)
        => this.InvokeActionWithReason(reason, () => this.Value = value);
}
