/*
 * Turns a sequence of accounts into a list of `ComboItem`s labelled by each account's current
 * name. Any value that is not an `Account` sequence, null included, fails.
 */
namespace LocalCopyTradingPanel.Convertors;

using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


public class AccountsToComboItemsConverter: IBindingValueConverter
{
	public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
	{
		convertedValue = null;
		if (value is not IEnumerable<Account> accounts)
			return false;

		convertedValue = accounts
			.Select(a => new ComboItem(a.GetCurrentName(), a))
			.ToList();
		return true;
	}
}
