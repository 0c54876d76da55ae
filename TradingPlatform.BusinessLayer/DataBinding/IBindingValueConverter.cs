namespace TradingPlatform.BusinessLayer.DataBinding;

/// <summary>
/// Converts a bound value on its way between two properties (both ways through one method): valueType is the type of
/// the receiving property, source the entity the value comes from. False: the value can't be converted and is not set.
/// </summary>
public interface IBindingValueConverter
{
    bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue);
}
