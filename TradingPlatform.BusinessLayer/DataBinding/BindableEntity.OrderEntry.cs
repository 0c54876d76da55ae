namespace TradingPlatform.BusinessLayer.DataBinding;

public abstract partial class BindableEntity
{
    /// <summary>Whether two values are the same by the comparison SetValue makes (046's order entry checks it before a
    /// setter that has side effects).</summary>
    protected static bool IsValueEquals<T>(T oldValue, T newValue) => EqualityComparer<T>.Default.Equals(oldValue, newValue);
}
