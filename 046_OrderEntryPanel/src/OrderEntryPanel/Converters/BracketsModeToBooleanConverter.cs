/*
 * Turns a BracketsMode into true when it equals the mode given at construction and false
 * otherwise, so a boolean binding such as a toggle can follow one specific mode.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.Converters
{
    class BracketsModeToBooleanConverter : IBindingValueConverter
    {
        private readonly BracketsMode expectedValue;

        public BracketsModeToBooleanConverter(BracketsMode expectedValue)
        {
            this.expectedValue = expectedValue;
        }

        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            // Any input that is not a BracketsMode, null included, fails the conversion and leaves
            // the output null.
            if (value is not BracketsMode bracketsMode)
                return false;
            
            convertedValue = bracketsMode == expectedValue;
            
            return true;
        }
    }
}
