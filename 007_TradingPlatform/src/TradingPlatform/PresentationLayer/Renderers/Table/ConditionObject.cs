/*
 * Stores a condition's text and, after UpdateValues, that text lowercased and parsed into double,
 * int, long and DateTime fields.
 */
using System.Globalization;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class ConditionObject
    {
        public double doubleValue;

        public int intValue;

        public long longValue;

        public DateTime dateTimeValue;

        public object objectValue;

        public string value = string.Empty;

        /// <summary>
        /// Empty text sets the three numeric fields to 0. A failed int or long parse also leaves 0,
        /// and a failed date parse leaves DateTime.MinValue; e.g. where '.' is the decimal
        /// separator, '12.5' gives intValue 0 while '12.0' gives 12. Any exception is swallowed,
        /// and fields not yet reached keep their old values.
        /// </summary>
        public void UpdateValues()
        {
            try
            {
                if (!string.IsNullOrEmpty(this.value))
                    this.value = this.value.ToLower();

                if (!string.IsNullOrEmpty(this.value))
                    this.doubleValue = DecimalConverter.Convert(this.value);
                else
                    this.doubleValue=0;
                if (!string.IsNullOrEmpty(this.value))
                    int.TryParse(this.value, NumberStyles.Any, CultureInfo.CurrentCulture, out this.intValue);
                else
                    this.intValue = 0; 
                if (!string.IsNullOrEmpty(this.value))
                    long.TryParse(this.value, NumberStyles.Any, CultureInfo.CurrentCulture, out this.longValue);
                else
                    this.longValue = 0;

                DateTime.TryParse(this.value, out this.dateTimeValue);
            }
            catch
            { }
        }

        public override string ToString()
        {
            return this.value;
        }
    }
}
