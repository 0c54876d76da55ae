using System.Runtime.CompilerServices;

namespace TradingPlatform.BusinessLayer.DataBinding;

public abstract partial class BindableEntity
{
    /// <summary>SetValue comparing by the given comparer (e.g. lists by their items' ids). Generic in the comparer so a
    /// null third argument still means SetValue's onChanged action.</summary>
    protected bool SetValue<T, TComparer>(ref T field, T value, TComparer comparer, [CallerMemberName] string propertyName = null)
        where TComparer : IEqualityComparer<T>
    {
        if (comparer == null ? EqualityComparer<T>.Default.Equals(field, value) : comparer.Equals(field, value))
            return false;

        field = value;
        this.OnPropertyChanged(propertyName);
        return true;
    }
}
