/*
 * Parses user-entered numbers leniently. Commas become dots unless the current culture groups
 * digits with commas (or the caller forces it), non-breaking spaces become plain spaces, and the
 * text is parsed with a dot as the decimal separator and a space as the group separator. If that
 * fails, every dot but the last is removed and parsing is retried; NaN means failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    internal static partial class Utils
    {
        private static readonly System.Globalization.NumberFormatInfo CustomNumberFormat;
        private static readonly bool UseDot;

        static Utils()
        {
            CustomNumberFormat = new System.Globalization.NumberFormatInfo
            {
                NumberDecimalSeparator = ".",
                NumberGroupSeparator = " "
            };
            // This is read once, so a culture change after start-up is not seen.
            UseDot = System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator != ",";
        }

        public static double ParseDouble(string text, bool onlyDotDelimeter = false)
        {
            if (UseDot || onlyDotDelimeter)
                text = text.Replace(",", ".");

            text = text.Replace('\u00A0', ' ');

            if (double.TryParse(text, System.Globalization.NumberStyles.Any, CustomNumberFormat, out double result))
                return result;

            var fixedDot = false;

            //fix double dot
            var inputLength = text.Length;
            // Scanning from the end makes the first dot met the last one, and removals only shift
            // characters already passed. For example, "1.234.5" becomes "1234.5" and parses as
            // 1234.5.
            for (int i = 0; i < inputLength; i++)
            {
                int index = text.Length - 1 - i;

                if (index < 0)
                    break;

                if (text[index] == '.')
                {
                    if (fixedDot)
                        text = text.Remove(index, 1);
                    else
                        fixedDot = true;
                }
            }

            if (double.TryParse(text, System.Globalization.NumberStyles.Any, CustomNumberFormat, out result))
                return result;

            return double.NaN;
        }

    }
}
