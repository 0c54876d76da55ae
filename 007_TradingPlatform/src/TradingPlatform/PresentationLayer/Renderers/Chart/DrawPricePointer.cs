/*
 * Describes queued plates for the price and time scales with their brushes, font, format and sort
 * order, plus comparers that order them before drawing. Price pointers add a type, price and
 * optional second line, and time pointers add a time value; both may carry a fixed pixel location
 * where -1 means it is derived from the value.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class DrawPointer
    {
        public readonly SolidBrush backgroundBrush;
        public readonly SolidBrush textBrush;
        public readonly string formatCurrentValue;
        public readonly Font Font;
        public readonly Pen borderPen;
        public readonly StringFormat StringFormat;
        /// <summary>
        /// The initializer is always overwritten by the constructor, whose default is -1.
        /// </summary>
        public readonly int SortIndex = 1;

        public DrawPointer(SolidBrush backgroundBrush, SolidBrush textBrush, string formatCurrentValue, System.Drawing.Font f = null, System.Drawing.Pen borderPen = null, StringFormat sf = null, int sortIndex = -1)
        {
            this.backgroundBrush = backgroundBrush;
            this.textBrush = textBrush;
            this.formatCurrentValue = formatCurrentValue;
            Font = f;
            this.borderPen = borderPen;
            StringFormat = sf;
            SortIndex = sortIndex;
        }
    }

    /// <summary>
    /// Orders pointers by SortIndex ascending.
    /// </summary>
    public abstract class DrawPointerComparer : IComparer<DrawPointer>
    {
        public int Compare(DrawPointer x, DrawPointer y)
        {
            return x.SortIndex.CompareTo(y.SortIndex);
        }
    }

    public class DrawPricePointer : DrawPointer
    {
        public readonly int yLocation;

        public readonly double priceValue;

        public readonly string formatPriceValue;

        public readonly DrawPricePointerTypeEnum DrawPointerTypeEnum;

        private string additionalText;

        public SolidBrush AdditionalTextBrush;

        public string AdditionalText
        {
            get
            {
                return additionalText;
            }

            set
            {
                additionalText = value;
            }
        }

        public DrawPricePointer(DrawPricePointerTypeEnum DrawPointerTypeEnum,
            double curPriceValue, SolidBrush backgroundBrush, SolidBrush textBrush, string formatcurPriceValue, System.Drawing.Font f = null, System.Drawing.Pen borderPen = null, StringFormat sf = null, int yLocation = -1, int sortIndex = -1) : base(backgroundBrush, textBrush, formatcurPriceValue, f, borderPen, sf, sortIndex)
        {
            priceValue = curPriceValue;
            formatPriceValue = formatcurPriceValue;
            this.DrawPointerTypeEnum = DrawPointerTypeEnum;
            this.yLocation = yLocation;
        }
    }

    /// <summary>
    /// The typed Compare is a new overload, not an implementation of IComparer&lt;DrawPointer&gt;,
    /// so it only runs when called with DrawPricePointer arguments; through the interface only
    /// SortIndex is compared.
    /// </summary>
    public class DrawPricePointerComparer : DrawPointerComparer
    {
        /// <summary>
        /// Sorts by pointer type descending, then SortIndex ascending, then price ascending.
        /// </summary>
        public int Compare(DrawPricePointer x, DrawPricePointer y)
        {
            if (x.DrawPointerTypeEnum != y.DrawPointerTypeEnum)
                return y.DrawPointerTypeEnum.CompareTo(x.DrawPointerTypeEnum);

            if (x.SortIndex != y.SortIndex)
                return base.Compare(x, y);

            return x.priceValue.CompareTo(y.priceValue);
        }
    }

    public class DrawTimePointer : DrawPointer
    {
        public readonly int xLocation;

        public readonly double timeValue;

        public readonly string formatTimeValue;

        public DrawTimePointer(
            double curTimeValue, SolidBrush backgroundBrush, SolidBrush textBrush, string formatcurTimeValue, System.Drawing.Font f = null, System.Drawing.Pen borderPen = null, StringFormat sf = null, int xLocation = -1, int sortIndex = -1) : base(backgroundBrush, textBrush, formatcurTimeValue, f, borderPen, sf, sortIndex)
        {
            timeValue = curTimeValue;
            formatTimeValue = formatcurTimeValue;
            this.xLocation = xLocation;
        }
    }

    public class DrawTimePointerComparer : DrawPointerComparer
    {
        /// <summary>
        /// Sorts by SortIndex, then by time ascending; like the price comparer, this overload is
        /// bypassed when called through the base interface.
        /// </summary>
        public int Compare(DrawTimePointer x, DrawTimePointer y)
        {
            if (x.SortIndex != y.SortIndex)
                return base.Compare(x, y);

            return x.timeValue.CompareTo(y.timeValue);
        }
    }
}
