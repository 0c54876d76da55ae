/*
 * Converts in both directions between a `ConnectionInfo` and a `ComboItem` labelled with its name.
 * Null converts to null successfully; a `ComboItem` without a `ConnectionInfo`, or any other type,
 * fails.
 */
namespace LocalCopyTradingPanel.Convertors;

using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


public class ConnectionInfoToComboItemConverter: IBindingValueConverter
{
	public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
	{
		convertedValue = null;
		if (value == null)
			return true;

		if (value is ConnectionInfo info)
		{
			convertedValue = new ComboItem(info.Name, info);
			return true;
		}

		if (value is ComboItem item)
		{
			convertedValue = item.Value as ConnectionInfo;
			return convertedValue != null;
		}

		return false;
	}
}
