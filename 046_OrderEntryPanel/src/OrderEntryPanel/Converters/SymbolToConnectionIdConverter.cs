/*
 * Picks the connection id for a symbol. A synthetic symbol whose LegsConnectionsIds holds exactly
 * one id gives that id, any other symbol gives its own ConnectionId, and non-symbols fail.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.Converters
{
    class SymbolToConnectionIdConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (value is not Symbol symbol)
            {
                return false;
            }

            if (symbol.SymbolType == SymbolType.Synthetic 
                && symbol is Synthetic synthetic 
                && synthetic.LegsConnectionsIds.Length == 1)
            {
                convertedValue = synthetic.LegsConnectionsIds.First();
                return true;
            }

            convertedValue = symbol.ConnectionId;
            return true;
        }
    }
}
