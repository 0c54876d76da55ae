namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>Binding helpers of the order entry panels (046).</summary>
public static class BindingExtensions
{
    /// <summary>WithPredicate for a predicate kept as a Predicate (the bracket views' form).</summary>
    public static Binding WithPredicate(this Binding binding, Predicate<IBindableEntity> predicate)
        => binding.WithPredicate(predicate == null ? null : new Func<IBindableEntity, bool>(predicate));
}
