/*
 * Converts between an Account and the ComboItem a combo box shows, in both directions, with a null
 * account shown as an "All" item whose value is null.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace CustomSessionsManagerScreen.Converters
{
    public class AccountIdToComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            if (valueType == typeof(Account))
            {
                var account = value as Account;

                convertedValue = account != null ?
                    new ComboItem(account.Name, account) :
                    new ComboItem("All", null);

                return true;
            }

            // Any ComboItem maps back to its Value cast to Account, so picking the "All" item
            // yields a null account.
            if (value is ComboItem comboItem)
            {
                convertedValue = comboItem.Value as Account;
                return true;
            }

            return false;
        }
    }
}
