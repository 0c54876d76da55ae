/*
 * Converts both ways between an OrderType and a ComboItem labelled with the type's name, for a
 * combo box bound to a single order type.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.Converters
{
    class OrderTypeToComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            // A null input counts as success with a null output, so a cleared selection passes
            // through instead of being rejected.
            if (value is null)
            {
                return true;
            }

            if (value is OrderType orderType)
            {
                convertedValue = new ComboItem(orderType.Name, orderType);
                return true;
            }

            if (value is ComboItem comboItem)
            {
                convertedValue = comboItem.Value as OrderType;
                // A combo item whose value is not an OrderType reports failure.
                return convertedValue is not null;
            }

            return false;
        }
    }
}
