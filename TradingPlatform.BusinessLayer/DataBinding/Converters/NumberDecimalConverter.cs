using System.Globalization;

namespace TradingPlatform.BusinessLayer.DataBinding.Converters;

/// <summary>Carries a number of type T to an editor's decimal and back (by the value's own type).</summary>
public abstract class NumberDecimalConverter<T> : IBindingValueConverter where T : struct
{
    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        convertedValue = null;
        try
        {
            switch (value)
            {
                case decimal d when valueType != typeof(decimal):
                    convertedValue = (T)Convert.ChangeType(d, typeof(T), CultureInfo.InvariantCulture);
                    return true;
                case T number:
                    convertedValue = Convert.ToDecimal(number, CultureInfo.InvariantCulture);
                    return true;
                case null:
                    return false;
                default:
                    convertedValue = valueType == typeof(decimal)
                        ? Convert.ToDecimal(value, CultureInfo.InvariantCulture)
                        : Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
                    return true;
            }
        }
        catch (Exception ex) when (ex is OverflowException or FormatException or InvalidCastException)
        {
            return false;
        }
    }
}

public class IntDecimalConverter : NumberDecimalConverter<int>
{ }

public class DoubleDecimalConverter : NumberDecimalConverter<double>
{ }

public class LongDecimalConverter : NumberDecimalConverter<long>
{ }
