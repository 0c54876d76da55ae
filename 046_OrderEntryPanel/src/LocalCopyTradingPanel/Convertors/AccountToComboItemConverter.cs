/*
 * Converts in both directions between an `Account` and a `ComboItem` labelled with the account's
 * current name. Null converts to null successfully; a `ComboItem` without an `Account`, or any
 * other type, fails.
 */
namespace LocalCopyTradingPanel.Convertors;

using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


public class AccountToComboItemConverter : IBindingValueConverter
{
	public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
	{
		convertedValue = null;
		if (value == null)
			return true;

		if (value is Account account)
		{
			convertedValue = new ComboItem(account.GetCurrentName(), account);
			return true;
		}

		if (value is ComboItem item)
		{
			convertedValue = item.Value as Account;
			return convertedValue != null;
		}

		return false;
	}
}
