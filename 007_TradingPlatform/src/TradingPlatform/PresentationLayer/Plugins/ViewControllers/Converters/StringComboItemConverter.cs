/*
 * Maps a string to a ComboItem that uses it as both text and value, and maps a ComboItem to its
 * raw Value; valueType is ignored and any other value returns false.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Converters
{

    public class StringComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;
            if (value is string fromString)
            {
                convertedValue = new ComboItem(fromString, fromString);
                return true;
            }
            else if (value is ComboItem fromComboItem)
            {
                convertedValue = fromComboItem.Value;
                return true;
            }

            return false;
        }
    }
}
