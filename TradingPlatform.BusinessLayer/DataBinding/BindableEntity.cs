using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>Base of bindable objects: SetValue stores a new value and raises PropertyChanged when it differs.</summary>
public abstract partial class BindableEntity : IBindableEntity
{
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>Stores the value; false (and no event) when it equals the stored one (by the comparer where given: 046's
    /// panels compare item lists by their items' ids).</summary>
    protected bool SetValue<T>(ref T field, T value, IEqualityComparer<T> comparer = null, [CallerMemberName] string propertyName = null)
    {
        if ((comparer ?? EqualityComparer<T>.Default).Equals(field, value))
            return false;

        field = value;
        this.OnPropertyChanged(propertyName);
        return true;
    }

    protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        => this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
}
