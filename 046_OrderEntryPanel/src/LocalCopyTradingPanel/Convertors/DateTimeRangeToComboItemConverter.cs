/*
 * Wraps a `DateTimeRange` in a `ComboItem` with an empty label, and unwraps it again. Null
 * converts to null successfully; a `ComboItem` holding something else, or any other type, fails.
 */
namespace LocalCopyTradingPanel.Convertors;

using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


public class DateTimeRangeToComboItemConverter: IBindingValueConverter
{
	public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
	{
		convertedValue = null;
		if (value == null)
			return true;

		if (value is DateTimeRange dateRange)
		{
			convertedValue = new ComboItem("", dateRange);
			return true;
		}

		if (value is ComboItem item)
		{
			convertedValue = item.Value as DateTimeRange;
			return convertedValue != null;
		}

		return false;
	}
}
