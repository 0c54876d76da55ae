namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>Names a property for bindings (the name the page and the bindings use for it).</summary>
[AttributeUsage(AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
public sealed class BindableAttribute : Attribute
{
    public string Name { get; }

    public BindableAttribute(string bindingName)
    {
        this.Name = bindingName;
    }
}
