/*
 * Holds the colors a table button cell draws with: a background and a border for the normal, hover
 * and disabled states, and again for selected rows. Font colors come from the base style. The
 * fields are public and mutable, so callers can adjust one instance in place.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableButtonItemStyle : TableItemStyle
    {
        /// <summary>
        /// The normal and hover backgrounds are equal here, so on hover only the border color
        /// changes.
        /// </summary>
        public Color BackGroundColorNormal = Color.FromArgb(37, 46, 55);
        public Color BackGroundColorHover = Color.FromArgb(37, 46, 55);
        public Color BackGroundColorDisabled = Color.FromArgb(28, 38, 47);

        public Color SelectedBackGroundColorNormal = Color.FromArgb(37, 46, 55);
        public Color SelectedBackGroundColorHover = Color.FromArgb(37, 46, 55);
        public Color SelectedBackGroundColorDisabled = Color.FromArgb(83, 92, 101);

        public Color BorderColorNormal = Color.FromArgb(19, 30, 40);
        public Color BorderColorHover = Color.FromArgb(83, 92, 101);
        public Color BorderColorDisabled = Color.FromArgb(28, 38, 47);

        public Color SelectedBorderColorNormal = Color.FromArgb(19, 30, 40);
        public Color SelectedBorderColorHover = Color.FromArgb(83, 92, 101);
        public Color SelectedBorderColorDisabled = Color.FromArgb(28, 38, 47);
    }
}
