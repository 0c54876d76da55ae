/*
 * Pairs a map of bar data keyed by a long value with the brushes and pens for zero levels and
 * unfinished auctions; the drawing objects are fixed at construction.
 */
using System.Collections.Generic;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.Shared
{
    internal class PriceScaleDescriptor
    {
        /// <summary>
        /// The dictionary starts empty and is filled by callers; only the reference is fixed.
        /// </summary>
        public readonly IDictionary<long, PriceScaleBarData> Bars;

        private Brush zerosTextBrush;

        public Brush ZerosTextBrush
        {
            get { return zerosTextBrush; }
            private set { zerosTextBrush = value; }
        }

        private Pen zerosPen;

        public Pen ZerosPen
        {
            get { return zerosPen; }
            private set { zerosPen = value; }
        }

        private Brush unfinishedActionTextBrush;

        public Brush UnfinishedActionTextBrush
        {
            get { return unfinishedActionTextBrush; }
            private set { unfinishedActionTextBrush = value; }
        }

        private Pen unfinishedActionPen;

        public Pen UnfinishedActionPen
        {
            get { return unfinishedActionPen; }
            private set { unfinishedActionPen = value; }
        }

        /// <summary>
        /// All four drawing objects are stored as given, with no null checks, and their setters are
        /// private, so they cannot be swapped later.
        /// </summary>
        public PriceScaleDescriptor(Brush zerosTextBrush,
                      Pen zerosPen,
                      Brush unfinishedActionTextBrush,
                      Pen unfinishedActionPen)
        {
            Bars = new Dictionary<long, PriceScaleBarData>();
            ZerosTextBrush = zerosTextBrush;
            ZerosPen = zerosPen;
            UnfinishedActionTextBrush = unfinishedActionTextBrush;
            UnfinishedActionPen = unfinishedActionPen;
        }
    }
}
