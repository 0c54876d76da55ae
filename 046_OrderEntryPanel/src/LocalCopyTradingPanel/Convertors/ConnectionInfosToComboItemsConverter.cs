/*
 * Turns a sequence of connection infos into a list of `ComboItem`s labelled with each connection
 * name. Any value that is not such a sequence, null included, fails.
 */
namespace LocalCopyTradingPanel.Convertors;

using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


public class ConnectionInfosToComboItemsConverter: IBindingValueConverter
{
	public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
	{
		convertedValue = null;
		if (value is not IEnumerable<ConnectionInfo> connections)
			return false;

		convertedValue = connections
			.Select(c => new ComboItem(c.Name, c))
			.ToList();
		return true;
	}
}
