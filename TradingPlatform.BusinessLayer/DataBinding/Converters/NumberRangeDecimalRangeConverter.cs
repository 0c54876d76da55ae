using System.Globalization;

namespace TradingPlatform.BusinessLayer.DataBinding.Converters;

/// <summary>Carries a range of T to an editor's range of decimals and back.</summary>
public abstract class NumberRangeDecimalRangeConverter<T> : IBindingValueConverter where T : struct, IComparable<T>
{
    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        convertedValue = null;
        try
        {
            switch (value)
            {
                case NumberRange<T> range:
                    convertedValue = new NumberRange<decimal>(Convert.ToDecimal(range.From, CultureInfo.InvariantCulture), Convert.ToDecimal(range.To, CultureInfo.InvariantCulture), range.Enabled);
                    return true;
                case NumberRange<decimal> decimalRange:
                    convertedValue = new NumberRange<T>((T)Convert.ChangeType(decimalRange.From, typeof(T), CultureInfo.InvariantCulture),
                        (T)Convert.ChangeType(decimalRange.To, typeof(T), CultureInfo.InvariantCulture), decimalRange.Enabled);
                    return true;
                default:
                    return false;
            }
        }
        catch (OverflowException)
        {
            return false;
        }
    }
}

public class IntRangeDecimalRangeConverter : NumberRangeDecimalRangeConverter<int>
{ }

public class DoubleRangeDecimalRangeConverter : NumberRangeDecimalRangeConverter<double>
{ }
