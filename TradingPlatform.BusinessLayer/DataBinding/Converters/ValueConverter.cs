namespace TradingPlatform.BusinessLayer.DataBinding.Converters;

/// <summary>Converts a bound value of type T with a function; a value of another type is not converted (not set).</summary>
public class ValueConverter<T> : IBindingValueConverter
{
    private readonly Func<T, object> convert;

    public ValueConverter(Func<T, object> convert)
    {
        this.convert = convert;
    }

    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        convertedValue = null;
        if (value is T typed)
            convertedValue = this.convert(typed);
        else if (value == null && default(T) == null)
            convertedValue = this.convert(default);
        else
            return false;
        return true;
    }
}
