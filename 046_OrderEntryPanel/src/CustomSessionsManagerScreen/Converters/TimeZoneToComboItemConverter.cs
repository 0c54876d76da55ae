/*
 * Converts between a platform TimeZone and a ComboItem labelled with the zone's ToString text, and
 * back.
 */
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace CustomSessionsManagerScreen.Converters
{
    public class TimeZoneToComboItemConverter : IBindingValueConverter
    {
        public bool TryConvert(object value, System.Type valueType, IBindableEntity source, out object convertedValue)
        {
            convertedValue = null;

            // Null converts to null and reports success before any type check, so it is accepted
            // in either direction.
            if (value == null)
                return true;

            if (value is TimeZone tz)
            {
                convertedValue = new ComboItem(tz.ToString(), tz);

                return true;
            }

            if (value is ComboItem comboItem)
            {
                convertedValue = (TimeZone)comboItem.Value;

                // Unlike the first two branches, success here depends on the item carrying a
                // non-null value.
                return convertedValue != null;
            }

            return false;
        }
    }
}
