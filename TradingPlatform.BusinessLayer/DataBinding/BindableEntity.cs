using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>Base of bindable objects: SetValue stores a new value and raises PropertyChanged when it differs.</summary>
public abstract partial class BindableEntity : IBindableEntity
{
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>Stores the value; false (and no event) when it equals the stored one. The action, where given, runs after the change.</summary>
    protected bool SetValue<T>(ref T field, T value, Action onChanged = null, [CallerMemberName] string propertyName = null)
    {
        if (EqualityComparer<T>.Default.Equals(field, value))
            return false;

        field = value;
        onChanged?.Invoke();
        this.OnPropertyChanged(propertyName);
        return true;
    }

    protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        => this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
}
