/*
 * Base font colors for table items in the normal, disabled and hovered states, selected or not.
 * Every one defaults to white.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableItemStyle
    {
        public Color FontNormal = Color.White;
        public Color FontDisabled = Color.White;
        public Color FontHovered = Color.White;
        public Color SelectedFontNormal = Color.White;
        public Color SelectedFontDisabled = Color.White;
        public Color SelectedFontHovered = Color.White;
    }
}
