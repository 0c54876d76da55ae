/*
 * Describes one price band on the scale: its zone type, its lower and upper price, its colour and
 * its text options. Every setter is private, so a zone never changes after the constructor runs.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.Shared
{
    internal class PriceZone
    {
        private PriceZoneType type;

        public PriceZoneType Type
        {
            get { return type; }
            private set { type = value; }
        }

        /// <summary>
        /// No check keeps MinPrice at or below MaxPrice; both bounds are taken exactly as passed
        /// in.
        /// </summary>
        private double minPrice;

        public double MinPrice
        {
            get { return minPrice; }
            private set { minPrice = value; }
        }

        private double maxPrice;

        public double MaxPrice
        {
            get { return maxPrice; }
            private set { maxPrice = value; }
        }

        private Color color;

        public Color Color
        {
            get { return color; }
            private set { color = value; }
        }

        private bool useScalingFont;

        public bool UseScalingFont
        {
            get { return useScalingFont; }
            private set { useScalingFont = value; }
        }

        /// <summary>
        /// Stored independently of UseScalingFont; the constructor does not link the two, so a zone
        /// may carry a manager it does not use, or none at all.
        /// </summary>
        private ScalingFontManager fontManager;

        public ScalingFontManager FontManager
        {
            get { return fontManager; }
            private set { fontManager = value; }
        }

        private bool useTextColor;

        public bool UseTextColor
        {
            get { return useTextColor; }
            private set { useTextColor = value; }
        }

        /// <summary>
        /// Arguments are copied straight into the private setters without validation, so callers
        /// must supply consistent bounds and font settings.
        /// </summary>
        public PriceZone(PriceZoneType type,
                     double minPrice,
                     double maxPrice,
                     Color color,
                     bool useScalingFont,
                     ScalingFontManager fontManager,
                     bool useTextColor)
        {
            Type = type;
            MinPrice = minPrice;
            MaxPrice = maxPrice;
            Color = color;
            UseScalingFont = useScalingFont;
            FontManager = fontManager;
            UseTextColor = useTextColor;
        }
    }
}
