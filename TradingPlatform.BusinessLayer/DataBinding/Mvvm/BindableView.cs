namespace TradingPlatform.BusinessLayer.DataBinding.Mvvm;

/// <summary>
/// A view bound to a context object: setting BindingContext drops the old bindings and calls BindContext, where the view
/// binds its elements' properties to the context's with Bind.
/// </summary>
public abstract partial class BindableView : BindableEntity, IDisposable
{
    private readonly List<Binding> bindings = new();
    private object bindingContext;

    public object BindingContext
    {
        get => this.bindingContext;
        set
        {
            if (ReferenceEquals(this.bindingContext, value))
                return;

            this.UnbindContext();
            this.bindingContext = value;
            if (this.bindingContext != null)
                this.BindContext();
            this.OnPropertyChanged();
        }
    }

    /// <summary>Override to bind the view's elements to the context.</summary>
    protected virtual void BindContext()
    { }

    /// <summary>Drops every binding made for the current context.</summary>
    protected virtual void UnbindContext()
    {
        foreach (var binding in this.bindings)
            binding.Dispose();
        this.bindings.Clear();
    }

    /// <summary>Binds the target's property to the same-named (or the named) property of the context.</summary>
    public Binding Bind(object target, string targetPropertyName, string sourcePropertyName = null)
    {
        var binding = new Binding(this.bindingContext, target, targetPropertyName, sourcePropertyName);
        this.bindings.Add(binding);
        return binding;
    }

    public virtual void Dispose()
    {
        this.UnbindContext();
        this.bindingContext = null;
    }
}
