/*
 * Converts between an IContainer and a ComboItem named after it, and back; there is no "All"
 * entry, so a null container becomes a null item.
 */
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace CustomSessionsManagerScreen.Converters
{
    public class ContainerToComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (valueType == typeof(IContainer))
            {
                var container = value as IContainer;

                convertedValue = container != null ?
                    new ComboItem(container.Name, container) :
                    null;

                return true;
            }

            // This branch is chosen by the requested type being ComboItem, not by the value's
            // runtime type; a null item, or one whose Value is not an IContainer, yields null but
            // is still reported as a successful conversion.
            if (valueType == typeof(ComboItem))
            {
                var comboItem = value as ComboItem;

                convertedValue = comboItem != null ?
                    comboItem.Value as IContainer :
                    null;

                return true;
            }

            return false;
        }
    }
}
