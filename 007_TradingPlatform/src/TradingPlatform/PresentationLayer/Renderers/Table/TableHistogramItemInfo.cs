/*
 * Display settings for a histogram drawn in a table cell: the value range, orientation, whether to
 * draw the value, and a fill color. The color setter keeps a brush matching the color in
 * brBackColor for drawing.
 */
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableHistogramItemInfo
    {
        double maxValue;

        public double MaxValue
        {
            get => maxValue;
            set => maxValue = value;
        }

        double minValue;

        public double MinValue
        {
            get => minValue;
            set => minValue = value;
        }

        TableHistogramItemOrientation orientation;

        public TableHistogramItemOrientation Orientation
        {
            get => orientation;
            set => orientation = value;
        }

        bool drawValue;

        public bool DrawValue
        {
            get => drawValue;
            set => drawValue = value;
        }

        Color histogramColor;

        internal Brush brBackColor;

        public Color HistogramColor
        {
            get => histogramColor;
            set
            {
                // A new SolidBrush is built only when the color actually changes, so brBackColor
                // always matches HistogramColor.
                if (histogramColor.Equals(value))
                    return;

                histogramColor = value;
                brBackColor = new SolidBrush(value);
            }
        }

        public TableHistogramItemInfo()
        {
            // The field starts as the default empty Color, so this assignment creates the first
            // brush unless the theme's buy color equals that value. Application.Instance and its
            // selected theme must exist before any instance is constructed.
            HistogramColor = Application.Instance.Themes.SelectedTheme.BuyColor;
        }
    }
}
