/*
 * Reads one typed value, by the setting name given at construction, out of a collection of setting
 * items. It fails when the input is not such a collection or when the lookup for that name as
 * TValue fails.
 */
using System;

namespace OrderEntryPanel.Converters;

using System;
using TradingPlatform.BusinessLayer.DataBinding;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

class OrderSettingsToValueConverter<TValue> : IBindingValueConverter
{
    private readonly string settingItemName;

    public OrderSettingsToValueConverter(string settingItemName)
    {
        this.settingItemName = settingItemName;
    }

    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        convertedValue = null;

        if (value is not IEnumerable<SettingItem> settingItems || !settingItems.TryGetValue(settingItemName, out TValue returnValue))
        {
            return false;
        }

        convertedValue = returnValue;

        return true;
    }
}
