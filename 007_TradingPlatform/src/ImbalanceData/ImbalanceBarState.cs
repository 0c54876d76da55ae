/*
 * Holds the drawing state of one bar: the info box whose settings and brushes the bar is drawn
 * with, an optional drawing item, and its open and close prices. The info box is fixed by the
 * constructor, while the item and both prices stay writable and are null until a caller assigns
 * them.
 */
using ImbalanceInfo;
using ImbalanceDrawing;

namespace ImbalanceData
{
    internal class ImbalanceBarState
    {
        private ImbalanceInfoBox imbalanceInfoBox;

        private ImbalanceBarItem imbalanceBarItem;

        /// <summary>
        /// Nullable, so a bar whose price was never set can be told apart from a real price of
        /// zero.
        /// </summary>
        private double? openPrice;

        private double? closePrice;

        public ImbalanceInfoBox ImbalanceInfoBox
        {
            get
            {
                return imbalanceInfoBox;
            }
            private set
            {
                imbalanceInfoBox = value;
            }
        }

        public ImbalanceBarItem ImbalanceBarItem
        {
            get
            {
                return imbalanceBarItem;
            }
            set
            {
                imbalanceBarItem = value;
            }
        }

        public double? OpenPrice
        {
            get
            {
                return openPrice;
            }
            set
            {
                openPrice = value;
            }
        }

        public double? ClosePrice
        {
            get
            {
                return closePrice;
            }
            set
            {
                closePrice = value;
            }
        }

        public ImbalanceBarState(ImbalanceInfoBox infoBox)
        {
            ImbalanceInfoBox = infoBox;
        }
    }
}
