/*
 * Converts between an Exchange and a ComboItem labelled with its ExchangeName, in both directions;
 * a null exchange is shown as an "All" item with a null value.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace CustomSessionsManagerScreen.Converters
{
    public class ExchangeToComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (valueType == typeof(Exchange))
            {
                var exchange = value as Exchange;

                convertedValue = exchange != null ?
                    new ComboItem(exchange.ExchangeName, exchange) :
                    new ComboItem("All", null);

                return true;
            }

            // Reading back any ComboItem gives its Value as an Exchange, so choosing "All" sets
            // the bound exchange to null.
            if (value is ComboItem comboItem)
            {
                convertedValue = comboItem.Value as Exchange;
                return true;
            }

            return false;
        }
    }
}
