/*
 * Converts a single SelectItem to a ComboItem, or a ComboItem back to a SelectItem, choosing the
 * direction by the runtime type of the value; valueType is ignored.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Converters
{

    public class SelectItemComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (value is SelectItem fromSelectItem)
            {
                // Value must implement IComparable or the cast throws; a confirmation of any type
                // other than MessageBoxParameters is dropped to null.
                convertedValue = new ComboItem(fromSelectItem.Text.loc(), (IComparable)fromSelectItem.Value)
                {
                    SeparatorGroup = fromSelectItem.SeparatorGroup,
                    SelectConfirmation = fromSelectItem.SelectConfirmation as MessageBoxParameters,
                    Action = fromSelectItem.Action,
                }; ;
                return true;
            }
            else if (value is ComboItem toComboItem)
            {
                // The reverse trip passes null as the text, so only value, separator group,
                // confirmation and action come back.
                convertedValue = new SelectItem(null, toComboItem.Value)
                {
                    SeparatorGroup = toComboItem.SeparatorGroup,
                    SelectConfirmation = toComboItem.SelectConfirmation,
                    Action = toComboItem.Action,
                };
                return true;
            }

            return false;
        }
    }
}
