using System.ComponentModel;
using System.Reflection;

namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>
/// Binds a property of a target to a property of a source. The source's changes go to the target (through the converter
/// and the predicate, if set); the target's changes go back to the source where the source property can be written.
/// A name that neither object has leaves the binding idle.
/// </summary>
public partial class Binding : IDisposable
{
    private readonly object source;
    private readonly object target;
    private readonly PropertyInfo sourceProperty;
    private readonly PropertyInfo targetProperty;
    private IBindingValueConverter converter;
    private Func<IBindableEntity, bool> predicate;
    private bool updating;
    private bool disposed;

    public object Source => this.source;
    public object Target => this.target;

    public Binding(object source, object target, string targetPropertyName, string sourcePropertyName = null)
    {
        this.source = source;
        this.target = target;
        sourcePropertyName ??= targetPropertyName;

        this.targetProperty = BindableProperty.Find(target?.GetType(), targetPropertyName);
        this.sourceProperty = BindableProperty.Find(source?.GetType(), sourcePropertyName);

        // the two names given the other way round
        if ((this.targetProperty == null || this.sourceProperty == null) && targetPropertyName != sourcePropertyName)
        {
            var swappedTarget = BindableProperty.Find(target?.GetType(), sourcePropertyName);
            var swappedSource = BindableProperty.Find(source?.GetType(), targetPropertyName);
            if (swappedTarget != null && swappedSource != null)
            {
                this.targetProperty = swappedTarget;
                this.sourceProperty = swappedSource;
            }
        }

        // a target property's bindable name names the source property it shares (e.g. a picker's SelectedDate marked
        // "value" binds to the setting's Value)
        if (this.sourceProperty == null && this.targetProperty?.GetCustomAttribute<BindableAttribute>()?.Name is { } bindableName)
            this.sourceProperty = BindableProperty.Find(source?.GetType(), bindableName);

        if (this.source is INotifyPropertyChanged sourceNotifier)
            sourceNotifier.PropertyChanged += this.Source_PropertyChanged;
        if (this.target is INotifyPropertyChanged targetNotifier && !ReferenceEquals(this.target, this.source))
            targetNotifier.PropertyChanged += this.Target_PropertyChanged;
    }

    public bool IsActive => this.sourceProperty != null && this.targetProperty != null && !this.disposed;

    public Binding WithConvertor(IBindingValueConverter converter)
    {
        this.converter = converter;
        return this;
    }

    public Binding WithConverter(IBindingValueConverter converter) => this.WithConvertor(converter);

    /// <summary>Source values pass to the target only while the predicate (given the source) allows it.</summary>
    public Binding WithPredicate(Func<IBindableEntity, bool> predicate)
    {
        this.predicate = predicate;
        return this;
    }

    /// <summary>Sets the target from the source's current value now.</summary>
    public Binding ApplyValue()
    {
        this.UpdateTarget();
        return this;
    }

    private void Source_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (this.IsActive && BindableProperty.Matches(this.sourceProperty, e.PropertyName))
            this.UpdateTarget();
    }

    private void Target_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (this.IsActive && BindableProperty.Matches(this.targetProperty, e.PropertyName))
            this.UpdateSource();
    }

    private void UpdateTarget()
    {
        if (!this.IsActive || this.updating || !this.targetProperty.CanWrite || !this.sourceProperty.CanRead)
            return;
        if (this.predicate != null && !this.predicate(this.source as IBindableEntity))
            return;

        this.ObserveValue();
        this.Transfer(this.source, this.sourceProperty, this.target, this.targetProperty);
    }

    private void UpdateSource()
    {
        if (!this.IsActive || this.updating || !this.sourceProperty.CanWrite || !this.targetProperty.CanRead)
            return;

        this.Transfer(this.target, this.targetProperty, this.source, this.sourceProperty);
    }

    private void Transfer(object from, PropertyInfo fromProperty, object to, PropertyInfo toProperty)
    {
        this.updating = true;
        try
        {
            object value = fromProperty.GetValue(from);
            if (this.converter != null)
            {
                if (!this.converter.TryConvert(value, toProperty.PropertyType, from as IBindableEntity, out value))
                    return;
            }
            else if (!TryChangeType(value, toProperty.PropertyType, out value))
                return;

            if (toProperty.CanRead && Equals(toProperty.GetValue(to), value)) // a set-only property (a view controller's) is always set
                return;
            toProperty.SetValue(to, value);
            if (ReferenceEquals(to, this.target))
                this.applyCallback?.Invoke();
        }
        finally
        {
            this.updating = false;
        }
    }

    private static bool TryChangeType(object value, Type type, out object result)
    {
        result = value;
        if (value == null)
            return !type.IsValueType || Nullable.GetUnderlyingType(type) != null;
        if (type.IsInstanceOfType(value))
            return true;
        try
        {
            var underlying = Nullable.GetUnderlyingType(type) ?? type;
            if (underlying == typeof(string))
                result = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
            else if (underlying.IsEnum)
                result = value is string s ? Enum.Parse(underlying, s) : Enum.ToObject(underlying, value);
            else
                result = Convert.ChangeType(value, underlying, System.Globalization.CultureInfo.InvariantCulture);
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }

    public void Dispose()
    {
        if (this.disposed)
            return;
        this.disposed = true;
        if (this.source is INotifyPropertyChanged sourceNotifier)
            sourceNotifier.PropertyChanged -= this.Source_PropertyChanged;
        if (this.target is INotifyPropertyChanged targetNotifier)
            targetNotifier.PropertyChanged -= this.Target_PropertyChanged;
    }
}
