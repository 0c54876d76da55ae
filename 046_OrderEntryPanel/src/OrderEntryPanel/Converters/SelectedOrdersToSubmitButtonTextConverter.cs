/*
 * Builds the submit button caption from the size of any collection by appending the count to the
 * localized word, e.g. three selected orders give "Submit (3)" in English; non-collections fail.
 */
using System;
using System.Collections;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.Converters
{
    class SelectedOrdersToSubmitButtonTextConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (value is not ICollection collection)
            {
                return false;
            }

            convertedValue = $"{loc._("Submit")} ({collection.Count})";

            return true;
        }
    }
}
