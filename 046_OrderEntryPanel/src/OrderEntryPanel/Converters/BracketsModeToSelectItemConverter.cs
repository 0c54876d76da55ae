/*
 * Converts both ways between a BracketsMode and a SelectItem whose value is the mode's integer, so
 * a selector control can bind to the mode.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.Converters
{
    class BracketsModeToSelectItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (value is BracketsMode bracketsMode)
            {
                convertedValue = new SelectItem(null, (int)bracketsMode);
                
                return true;
            }
            
            if (value is SelectItem selectItem)
            {
                // The reverse direction casts the item's Value back to BracketsMode, so it expects
                // the integer stored by the branch above; any other input fails.
                convertedValue = (BracketsMode)selectItem.Value;
                
                return true;
            }
            
            return false;
        }
    }
}
