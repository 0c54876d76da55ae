/*
 * Converts between a connection id string and a ComboItem labelled with that connection's name,
 * and back again; a null id or the literal "All" becomes an "All" item whose value is null.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace CustomSessionsManagerScreen.Converters
{
    public class ConnectionIdToComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (valueType == typeof(string))
            {
                var connectionId = value as string;

                convertedValue = connectionId != null && connectionId != "All" ?
                    new ComboItem(Core.Instance.Connections[connectionId]?.Name, connectionId) :
                    new ComboItem("All", null);

                return true;
            }

            // The reverse direction returns the item's Value as a string, so the "All" item gives
            // null rather than the text "All".
            if (value is ComboItem comboItem)
            {
                convertedValue = comboItem.Value as string;
                return true;
            }

            return false;
        }
    }
}
