/*
 * Turns an array of order types into a new list of combo items, each labelled with its type's name
 * and holding the type itself as its value. An empty array gives an empty list, and other inputs
 * fail.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.Converters
{
    class OrderTypesToComboItemsConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (value is not OrderType[] orderTypes)
            {
                return false;
            }

            convertedValue = orderTypes.Select(ot => new ComboItem(ot.Name, ot)).ToList();

            return true;
        }
    }
}
