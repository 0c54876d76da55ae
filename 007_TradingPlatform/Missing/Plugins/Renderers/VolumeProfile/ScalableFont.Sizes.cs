// Chart centre: the scalable font's fonts of one size (6..12, regular or bold), made once from the raw font
// and kept until the raw font changes, and its size picked from a cell's width and height.
using System;
using System.Drawing;
using System.Threading;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    partial class ScalableFont
    {
        internal Font 낿(int size, bool bold)
        {
            size = Math.Max(MinFontSize, Math.Min(MaxFontSize, size));
            var fonts = bold ? boldFonts : regularFonts;
            int index = size - MinFontSize;
            var font = fonts[index];
            if (font == null)
            {
                var style = bold ? RawFont.Style | FontStyle.Bold : RawFont.Style & ~FontStyle.Bold;
                var created = new Font(RawFont.FontFamily, size, style, RawFont.Unit);
                font = Interlocked.CompareExchange(ref fonts[index], created, null) ?? created;
                if (!ReferenceEquals(font, created))
                {
                    created.Dispose();
                }
            }

            return font;
        }

        internal Font GetFont(int width, int height) => GetScaledFont(width, height);

        internal Font Get(int width, int height) => GetScaledFont(width, height);
    }
}
