/*
 * Turns label/range pairs into `ComboItem`s whose text is the pair's key and whose value is the
 * range. Any value that is not such a pair sequence, null included, fails.
 */
namespace LocalCopyTradingPanel.Convertors;

using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;


public class DateTimeRangesToComboItemsConverter: IBindingValueConverter
{
	public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
	{
		convertedValue = null;
		if (value is not IEnumerable<KeyValuePair<string, DateTimeRange>> dateRange)
			return false;

		convertedValue = dateRange
			.Select(i => new ComboItem(i.Key, i.Value))
			.ToList();
		return true;
	}
}
