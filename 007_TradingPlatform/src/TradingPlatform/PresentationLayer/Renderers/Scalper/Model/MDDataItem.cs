/*
 * Extends the book row with a quote timestamp, two drawing colors and a separator pen. It also
 * adds two internal auxiliary values that start at zero.
 */
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    public partial class MDDataItem : Level2DataItemBase
    {
        public DateTime QuoteDateTime;
        public Color BackColor, FontColor;
        internal double auxiliaryValue1 = 0, auxiliaryValue2 = 0;

        public System.Drawing.Pen separatorPen;

        public MDDataItem() { }
    }
}
