using System.Globalization;

namespace TradingPlatform.BusinessLayer.DataBinding.Converters;

/// <summary>Shows a setting's value as text (a chosen item by its text, numbers in the current culture).</summary>
public class SettingItemToStringConverter : IBindingValueConverter
{
    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        if (value is SettingItem item)
            value = item.Value;

        convertedValue = value switch
        {
            null => string.Empty,
            SelectItem selectItem => loc._(selectItem.Text),
            IFormattable formattable => formattable.ToString(null, CultureInfo.CurrentCulture),
            _ => value.ToString(),
        };
        return true;
    }
}
