/*
 * Converts a theme to the combo-box item that shows it and back again, for binding a single
 * selection. Each item is labelled with the theme's name, keeps the theme as its value and takes
 * the theme's separator group.
 */
using System;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ThemesManagerScreen.Converters;

internal class ThemeToComboItemConverter : IBindingValueConverter
{
    public bool TryConvert(object value, Type valueType, IBindableEntity source, out object convertedValue)
    {
        convertedValue = null;
        switch (value)
        {
            // A null value converts successfully to null, so a cleared selection can still bind.
            case null:
                return true;
            case ITheme theme:
                convertedValue = new ComboItem(theme.Name, theme)
                {
                    SeparatorGroup = theme.GetSeparatorGroup(),
                };
                return true;
            case ComboItem comboItem:
                convertedValue = comboItem.Value as ITheme;
                return convertedValue is not null;
            default:
                return false;
        }
    }
}
