/*
 * Converts between a single SlTpHolder and a list of them: a holder is wrapped in a one-item list,
 * and a sequence yields its first holder, or null when it is empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.Converters
{
    class SlTpHolderCollectionConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            if (value is SlTpHolder newItemValue)
            {
                convertedValue = new List<SlTpHolder> { newItemValue };
                return true;
            }

            if (value is IEnumerable<SlTpHolder> enumerable)
            {
                convertedValue = enumerable.FirstOrDefault();
                return true;
            }

            // When the value matches neither shape, the requested target type picks the result:
            // SlTpHolder gives an empty list, IList<SlTpHolder> gives null, and anything else
            // fails.
            if (valueType == typeof(SlTpHolder))
            {
                convertedValue = new List<SlTpHolder>();
                return true;
            }

            if (valueType == typeof(IList<SlTpHolder>))
            {
                convertedValue = null;
                return true;
            }

            convertedValue = null;
            return false;
        }
    }
}
