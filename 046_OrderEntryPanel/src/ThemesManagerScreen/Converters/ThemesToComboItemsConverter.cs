/*
 * Turns any sequence of themes into a list of combo-box items, each labelled with the theme's
 * name, holding the theme as its value and carrying its separator group; any other input fails
 * with a null result.
 */
using System.Linq;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ThemesManagerScreen.Converters
{
    internal class ThemesToComboItemsConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;
            if (value is not System.Collections.Generic.IEnumerable<ITheme> themes)
            {
                return false;
            }

            // ToList builds the items once, so the bound list is not rebuilt each time it is
            // enumerated.
            convertedValue = themes
                .Select(t => new ComboItem(t.Name, t)
                {
                    SeparatorGroup = t.GetSeparatorGroup(),
                })
                .ToList();

            return true;
        }
    }
}
