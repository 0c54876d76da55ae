/*
 * Holds settings and plain data for chart overlays: date-range markers with their brush and pen,
 * bar hover and selection brushes, a range stick record, and shared numeric constants.
 * DateRangeSettings keeps its brush and pen in step with DataRangeMainColor, and reports a range
 * only when exactly two sticks exist.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class DateRangeSettings
    {
        private System.Drawing.Color dataRangeMainColor;
        public System.Drawing.Brush DataRangeMainBrush;
        public System.Drawing.Pen DataRangeMainPen;
        public List<DateRangeStick> DateRange;
        public string PropertyGroup;
        public string NamePrefix;
        /// <summary>
        /// Setting the color builds a new brush but recolors the existing pen in place, so anyone
        /// holding the pen sees the change while a held brush keeps the old color.
        /// </summary>
        public Color DataRangeMainColor
        {
            get
            {
                return dataRangeMainColor;
            }

            set
            {
                dataRangeMainColor = value;
                DataRangeMainBrush = new SolidBrush(dataRangeMainColor);
                DataRangeMainPen.Color = dataRangeMainColor;
            }
        }

        public bool KeepRange;
        public bool FirstInit;
        public bool OnlyOneBorder;

        /// <summary>
        /// Defaults give a dark olive pen and brush, an empty stick list and KeepRange on, while
        /// FirstInit and OnlyOneBorder stay false.
        /// </summary>
        public DateRangeSettings()
        {
            dataRangeMainColor = System.Drawing.Color.DarkOliveGreen;
            DataRangeMainPen = new System.Drawing.Pen(dataRangeMainColor);
            DataRangeMainBrush = new SolidBrush(dataRangeMainColor);
            DateRange = new List<DateRangeStick>();
            NamePrefix = string.Empty;
            KeepRange = true;
        }

        public DateRangeSettings(string propertyGroup) : this()
        {
            this.PropertyGroup = propertyGroup;
        }

        /// <summary>
        /// Both outputs are reset to zero first, so callers get zeros on failure; with sticks at 30
        /// and 10 the result is from 10, to 30 regardless of order.
        /// </summary>
        public bool TryGetFromTo(out double from, out double to)
        {
            from = to = 0;
            if (DateRange == null || DateRange.Count != 2)
                return false;

            from = System.Math.Min(DateRange[0].Data, DateRange[1].Data);
            to = System.Math.Max(DateRange[0].Data, DateRange[1].Data);
            return true;
        }

        #region Properties

        /// <summary>
        /// Each read returns a new, empty list, so items added to it are not kept.
        /// </summary>
        public System.Collections.ArrayList Properties
        {
            get
            {
                return new System.Collections.ArrayList();
            }
        }

        public void callBack(System.Collections.ArrayList properties)
        {
        }
        #endregion
    }

    public class BarSelectorSettings
    {
        public Pen penHoverBar;
        public SolidBrush brushHoverBar;
        public SolidBrush brusSmallSizeHoverBar;
        public SolidBrush brusSmallSizeSelectionBar;

        /// <summary>
        /// All three hover brushes share one translucent color with alpha 80, and the hover pen is
        /// two pixels wide; selection uses a separate, fainter yellow with alpha 26.
        /// </summary>
        public BarSelectorSettings()
        {
            Color colBlueNeon = Color.FromArgb(80, 0, 86, 108);
            this.penHoverBar = Utils.ProcessPen(colBlueNeon, 2);
            this.brushHoverBar = new SolidBrush(colBlueNeon);
            this.brusSmallSizeHoverBar = new SolidBrush(colBlueNeon);
            this.brusSmallSizeSelectionBar = new SolidBrush(Color.FromArgb(26, 250, 255, 0));
        }
    }


    [Serializable]
    public class DateRangeStick
    {
        public Rectangle CollapserRect;

        public TrackSide Side;

        public double Data;

        public string AdditionalText;

        public bool NoData;
    }

    /// <summary>
    /// Several constants share values (grOpen and grAsk are 0, grClose and grBid are 1, grHL and
    /// grFreeHand are 4), so a stored number only has meaning together with the context that chose
    /// it.
    /// </summary>
    public class ProMath
    {
        public const double
                infinityMinus = -9.999999999999999e8,
                infinity = 9.999999999999999e8;

        public const int
                grFreeHand = 4;

        public const int
                grOpen = 0,
                grClose = 1,
                grBid = 1,
                grAsk = 0,
                grHi = 2,
                grLow = 3,
                grHL = 4,
                grHLC = 5,
                grHLCC = 6,
                grZero = 7,
                grOne = 8,
                grCloseMinusOpen = 9,
                grCloseMinusHi = 10,
                grCloseMinusLow = 11,
                grVolume = 12;

        public const int
                grSimple = 0,
                grExponential = 1,
                grLinearWeighted = 2,
                grModified = 3;
    }
}
