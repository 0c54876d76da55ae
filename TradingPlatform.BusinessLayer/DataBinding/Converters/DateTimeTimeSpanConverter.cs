namespace TradingPlatform.BusinessLayer.DataBinding.Converters;

/// <summary>
/// Carries a time of day (TimeSpan) to a date-time editor and back: a TimeSpan becomes that time on a fixed date, a
/// DateTime gives its time of day.
/// </summary>
public class DateTimeTimeSpanConverter : IBindingValueConverter
{
    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        switch (value)
        {
            case TimeSpan time:
                convertedValue = DateTime.MinValue.Add(time);
                return true;
            case DateTime dateTime:
                convertedValue = dateTime.TimeOfDay;
                return true;
            default:
                convertedValue = null;
                return false;
        }
    }
}
