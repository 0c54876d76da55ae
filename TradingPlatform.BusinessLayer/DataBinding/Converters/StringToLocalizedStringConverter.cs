namespace TradingPlatform.BusinessLayer.DataBinding.Converters;

/// <summary>Shows a text key as its text in the current language.</summary>
public class StringToLocalizedStringConverter : IBindingValueConverter
{
    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        convertedValue = value is string text ? loc._(text) : value?.ToString();
        return true;
    }
}
