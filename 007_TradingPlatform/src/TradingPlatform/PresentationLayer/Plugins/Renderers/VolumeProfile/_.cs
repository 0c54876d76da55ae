/*
 * Supplies fonts sized from width and height scaling values, plus two small holders: one for a
 * volume value and one for a pair of level colours. ScalableFont keeps a raw font and two cache
 * arrays, regular and bold, with one slot per size from MinFontSize to MaxFontSize. GetScaledFont
 * picks a size from the scaling values and passes it with a bold flag to 낿. Assigning RawFont
 * swaps in empty caches and disposes the fonts cached before.
 */
using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    partial class ScalableFont : IDisposable
    {
        int minFontSize;
        int maxFontSize;

        System.Drawing.Font rawFont;

        /// <summary>
        /// Both arrays have MaxFontSize - MinFontSize + 1 slots, seven with the default bounds, and
        /// ResetFonts replaces them whole.
        /// </summary>
        System.Drawing.Font[] regularFonts;
        System.Drawing.Font[] boldFonts;

        public int MinFontSize
        {
            get { return minFontSize; }
            private set { minFontSize = value; }
        }
        public int MaxFontSize
        {
            get { return maxFontSize; }
            private set { maxFontSize = value; }
        }
        public Font RawFont
        {
            get { return rawFont; }
            set
            {
                rawFont = value;
                this.ResetFonts();
            }
        }
        /// <summary>
        /// The size bounds must be set before RawFont, because its setter sizes the caches from
        /// them.
        /// </summary>
        public ScalableFont(Font font)
        {
            MinFontSize = 6;
            MaxFontSize = 12;
            RawFont = font;
        }
        /// <summary>
        /// Falls back to a regular 7-point font.
        /// </summary>
        public ScalableFont()
            : this(new Font(g.qf.낭냁(), 7, System.Drawing.FontStyle.Regular))
        {

        }
        /// <summary>
        /// Each scaling value maps to a size from 6 to 12 by thresholds, and the smaller size wins.
        /// Example: a height of 28 gives 10 and a width of 32 gives 9, so 9 is used; a width of 25
        /// or less always gives 6.
        /// </summary>
        internal Font GetScaledFont(int widthScaling, int heightScaling)
        {
            int heightSize = 6;
            if (heightScaling > 35)
            {
                heightSize = 12;
            }
            else if (heightScaling > 30)
            {
                heightSize = 11;
            }
            else if (heightScaling > 25)
            {
                heightSize = 10;
            }
            else if (heightScaling > 21)
            {
                heightSize = 9;
            }
            else if (heightScaling > 18)
            {
                heightSize = 8;
            }
            else if (heightScaling > 14)
            {
                heightSize = 7;
            }
            else
            {
                heightSize = 6;
            }

            int widthSize = 6;
            if (widthScaling > 50)
            {
                widthSize = 12;
            }
            else if (widthScaling > 40)
            {
                widthSize = 11;
            }
            else if (widthScaling > 34)
            {
                widthSize = 10;
            }
            else if (widthScaling > 30)
            {
                widthSize = 9;
            }
            else if (widthScaling > 27)
            {
                widthSize = 8;
            }
            else if (widthScaling > 25)
            {
                widthSize = 7;
            }

            // Only a style that is exactly Bold counts; Bold combined with another style gives
            // false.
            return this.낿(Math.Min(heightSize, widthSize), RawFont.Style == FontStyle.Bold);
        }
        private void ResetFonts()
        {
            int count = MaxFontSize - MinFontSize + 1;

            // Interlocked.Exchange installs the new array and returns the old one in a single
            // step, so the old fonts are disposed once the field no longer refers to them.
            DisposeFonts(Interlocked.Exchange(ref regularFonts, new Font[count]));
            DisposeFonts(Interlocked.Exchange(ref boldFonts, new Font[count]));
        }
        private static void DisposeFonts(Font[] fonts)
        {
            if (fonts == null)
            {
                return;
            }

            for (int i = 0; i < fonts.Length; i++)
            {
                // Clearing each slot before disposing means a font is disposed at most once, even
                // if two calls reach the same array.
                Interlocked.Exchange(ref fonts[i], null)?.Dispose();
            }
        }
        /// <summary>
        /// Releases the cached fonts only; the arrays stay in place with their slots set to null.
        /// </summary>
        public void Dispose()
        {
            DisposeFonts(regularFonts);
            DisposeFonts(boldFonts);
        }
    }
    /// <summary>
    /// Holds one value of a volume field with a time and a coloring manager; only code in the same
    /// assembly can set the first three.
    /// </summary>
    class VolumeValueInfo
    {
        TradingPlatform.BusinessLayer.VolumeAnalysisField source;

        double currentValue;
        long time;
        CustomColoringManager customColoringManager;
        public TradingPlatform.BusinessLayer.VolumeAnalysisField Source
        {
            get { return source; }
            internal set { source = value; }
        }
        public double CurrentValue
        {
            get { return currentValue; }
            internal set { currentValue = value; }
        }
        public long Time
        {
            get { return time; }
            internal set { time = value; }
        }
        internal CustomColoringManager CustomColoringManager
        {
            get { return customColoringManager; }
            set { customColoringManager = value; }
        }
    }
    /// <summary>
    /// Pairs a text colour with a background colour.
    /// </summary>
    class LevelColors
    {
        Color textColor;
        Color backColor;
        public Color TextColor
        {
            get { return textColor; }
            set { textColor = value; }
        }
        public Color BackColor
        {
            get { return backColor; }
            set { backColor = value; }
        }
        public LevelColors(Color textColor, Color backColor)
        {
            TextColor = textColor;
            BackColor = backColor;
        }
    }
}
