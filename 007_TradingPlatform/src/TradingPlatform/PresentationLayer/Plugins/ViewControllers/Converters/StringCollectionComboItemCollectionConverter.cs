/*
 * Converts between string sequences and ComboItem lists for bindings. valueType is matched exactly
 * against IEnumerable<string> or IEnumerable<ComboItem>, so a concrete type such as List<string>
 * returns false.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Converters
{

    public class StringCollectionComboItemCollectionConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;
            if (valueType == typeof(IEnumerable<string>))
            {
                if (value is IEnumerable<string> fromCollection)
                    convertedValue = fromCollection.Select(x => new ComboItem(x, x)).ToList();
                else
                    convertedValue = Array.Empty<ComboItem>();
                return true;
            }

            if (valueType == typeof(IEnumerable<ComboItem>))
            {
                if (value is IEnumerable<ComboItem> fromCollection)
                    convertedValue = fromCollection.Select(x => x.Value.ToString()).ToList();
                else
                    convertedValue = Array.Empty<string>();
                return true;
            }

            return false;
        }
    }
}
