/*
 * Binding converter between collections of SelectItem and collections of ComboItem. The direction
 * is picked by the interfaces of the requested value type, not by the value itself. A target type
 * implementing ICollection<SelectItem> yields a list of ComboItem, and one implementing
 * ICollection<ComboItem> yields a list of SelectItem; any other type returns false.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Converters
{

    public class SelectItemCollectionComboItemCollectionConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (valueType.GetInterfaces().Any(x => x.IsGenericType && x == typeof(ICollection<SelectItem>)))
            {
                if (value is ICollection<SelectItem> fromCollection)
                {
                    // Text is localized and Value is cast to IComparable, which throws for a value
                    // that is not comparable; a confirmation that is not MessageBoxParameters
                    // becomes null.
                    convertedValue = fromCollection.Select(x => new ComboItem(x.Text.loc(), (IComparable)x.Value)
                    {
                        SeparatorGroup = x.SeparatorGroup,
                        SelectConfirmation = x.SelectConfirmation as MessageBoxParameters,
                        Action = x.Action,
                    }).ToList();
                }
                else
                    convertedValue = Array.Empty<ComboItem>().ToList();

                return true;
            }

            if (valueType.GetInterfaces().Any(x => x.IsGenericType && x == typeof(ICollection<ComboItem>)))
            {
                if (value is ICollection<ComboItem> fromCollection)
                {
                    convertedValue = fromCollection.Select(x => new SelectItem(x.Title, x.Value)
                    {
                        SeparatorGroup = x.SeparatorGroup,
                        SelectConfirmation = x.SelectConfirmation,
                        Action = x.Action
                    }).ToList();
                }
                else
                    convertedValue = Array.Empty<SelectItem>().ToList();

                return true;
            }

            return false;
        }
    }
}
