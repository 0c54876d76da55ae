/*
 * Takes visibility from the binding source rather than the bound value: a ButtonAction is visible
 * only when Visible is true and Hidden is false, and any other source fails the conversion.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using OrderEntryPanel.Business.ButtonActions;


namespace OrderEntryPanel.Converters
{
    class ButtonActionVisibilityConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (source is not ButtonAction buttonAction)
            {
                return false;
            }

            convertedValue = buttonAction.Visible && !buttonAction.Hidden;

            return true;
        }
    }
}
