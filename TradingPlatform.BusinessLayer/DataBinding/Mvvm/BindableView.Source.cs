namespace TradingPlatform.BusinessLayer.DataBinding.Mvvm;

public abstract partial class BindableView
{
    /// <summary>Binds the target's property to a property of another source than the context (046's alerts manager binds
    /// each row's cells to its alert monitor); dropped with the context's bindings.</summary>
    public Binding Bind(object target, string targetPropertyName, object source, string sourcePropertyName)
    {
        var binding = new Binding(source, target, targetPropertyName, sourcePropertyName);
        this.bindings.Add(binding);
        return binding;
    }
}
