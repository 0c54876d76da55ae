/*
 * Converts binding values between ComboItem and its value. A ComboItem yields its Value, and an
 * enum value is wrapped in a ComboItem titled with its description. Anything else reports failure
 * with a null result.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;

    public class EnumToComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;
            if (value is ComboItem item)
            {
                convertedValue = item.Value;
                return true;
            }
            else if (value is Enum enumValue)
            {
                convertedValue = new ComboItem(enumValue.GetDescription(), enumValue);
                return true;
            }

            return false;
        }
    }
}
