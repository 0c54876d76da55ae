namespace TradingPlatform.BusinessLayer.DataBinding.Mvvm;

public abstract partial class BindableView
{
    /// <summary>Binds the view's own property of that bindable name to the context's same-named property.</summary>
    public Binding Bind(string propertyName) => this.Bind(this, propertyName);

    /// <summary>Drops the bindings made for that target (e.g. a row controller that goes away).</summary>
    public void Unbind(object target)
    {
        foreach (var binding in this.bindings.Where(b => ReferenceEquals(b.Target, target)).ToList())
        {
            binding.Dispose();
            this.bindings.Remove(binding);
        }
    }
}
