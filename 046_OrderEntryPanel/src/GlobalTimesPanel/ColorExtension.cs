using System.Drawing;
using System.Globalization;

namespace GlobalTimesPanel
{
    /// <summary>
    /// Extension methods for a color.
    /// </summary>
    public static class ColorExtension
    {
        /// <summary>
        /// Convert color to rbga string
        /// </summary>
        /// <param name="c">Color</param>
        public static string ColorToRGBAForCSS(this Color c)
        {
            // Alpha goes from 0–255 to 0–1 and is written with the invariant culture so the
            // decimal point stays a dot; A = 128 gives "rgba(255,0,0,0.5019607843137255)" for red.
            return $"rgba({c.R},{c.G},{c.B},{(c.A / 255.0d).ToString(CultureInfo.InvariantCulture)})";
        }
    }
}
