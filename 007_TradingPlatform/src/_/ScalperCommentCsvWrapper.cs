/*
 * Writes the whole scalper comment cache to CSV bytes and rebuilds a cache from such bytes,
 * leaving the storage to subclasses through SaveData and LoadData. Export writes a header line,
 * then one row per comment with symbol id, vendor name, price, text, the custom-style flag, font
 * and two colours. Import skips the header, blank lines and short rows, and splits fields with a
 * quote-aware splitter. It then resolves each row to symbols on every connection of the named
 * vendor and files the comment under its price. Both directions share the InProcess flag, so a
 * call made while another is running returns at once with an empty message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using 난;
using 너;

namespace 냣
{
    internal abstract class ScalperCommentCsvWrapper : 난낖, ICustomizable
    {
        /// <summary>
        /// ParseFont and ParseColor split on this character; rows are split by SplitCsvLine, which
        /// does its own comma test.
        /// </summary>
        protected const char ValueSeparator = ',';

        private bool inProcess = false;
        protected bool InProcess
        {
            get { return inProcess; }
            private set { inProcess = value; }
        }

        public abstract 난넃 Type { get; }
        public abstract IList<SettingItem> Settings { get; set; }
        public abstract IList<SettingItem> 낿(SettingItemRelation relation, int startSortIndex);
        public abstract bool 낰();
        protected abstract bool SaveData(byte[] data, 난냾 타입, out string error);
        /// <summary>
        /// Subclasses report failure by returning false with an error text, and the caller adds
        /// that text to its message.
        /// </summary>
        protected abstract bool LoadData(난냾 타입, out byte[] data, out string error);

        public void 낿(ScalperCommentCache command, 난냾 타입, out string message)
        {
            // An empty message marks a skipped call; the export action reports nothing when it
            // gets one.
            if (InProcess)
            {
                message = string.Empty;
                return;
            }
            try
            {
                InProcess = true;

                using (var stream = new MemoryStream())
                using (var writer = new StreamWriter(stream, Encoding.UTF8))
                {
                    writer.WriteLine(g.qf.냣냇());

                    foreach (ScalperSymbolComments cache in command.CacheBySymbol.Values)
                    {
                        foreach (SortedList<double, ScalperComment> priceList in cache.CommentsByPrice.Values)
                        {
                            foreach (ScalperComment comment in priceList.Values)
                            {
                                // Invariant culture keeps the decimal point a dot, so a file
                                // written under one locale reads back under another; the reader
                                // parses with invariant culture as well.
                                string price = Convert.ToString(comment.Price, System.Globalization.CultureInfo.InvariantCulture);
                                bool CustomStyle = comment.UseCustomStyle;
                                string font = Font(comment.Font);
                                string fontColor = Color(comment.TextColor);
                                string backColor = Color(comment.BackColor);
                                // Quote characters in the comment text are doubled so that the
                                // quoted field reads back as a single field.
                                string commentText = comment.Comment?.Replace("\"", "\"\"");
                                writer.WriteLine($"{cache.Symbol.Id}{g.qf.내()}{cache.Symbol.Connection.VendorName}{g.qf.냣넁()}{price}{g.qf.냣넏()}{commentText}{g.qf.냣넏()}{CustomStyle}{g.qf.냣넏()}{font}{g.qf.냣넏()}{fontColor}{g.qf.냣넏()}{backColor}{g.qf.냣냧()}");
                            }
                        }
                    }
                    // StreamWriter buffers its output, so without Flush stream.ToArray would miss
                    // the last rows. Encoding.UTF8 also writes a byte order mark at the front,
                    // which the StreamReader used on import detects.
                    writer.Flush();
                    if (SaveData(stream.ToArray(), 타입, out string errorMessage))
                    {
                        message = g.qf.냣냪();
                    }
                    else
                    {
                        message = g.qf.냣냟() + errorMessage;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception while writing is turned into a failure message instead of
                // propagating, and finally clears InProcess on every path.
                message = g.qf.냣냟() + ex.Message;
            }
            finally
            {
                InProcess = false;
            }
        }

        public ScalperCommentCache 낿(난냾 타입, out string message)
        {
            if (InProcess)
            {
                message = string.Empty;
                return null;
            }

            // The flag is set outside the try, so the early return below has to clear it by hand.
            InProcess = true;
            if (!LoadData(타입, out byte[] bytes, out string 에러))
            {
                message = g.qf.냣넑() + 에러;
                InProcess = false;
                return null;
            }

            ScalperCommentCache command = new ScalperCommentCache();

            using (var memoryStream = new MemoryStream(bytes))
            using (var streamReader = new StreamReader(memoryStream, Encoding.UTF8))
            {
                bool 첫줄 = true;

                try
                {
                    while (!streamReader.EndOfStream)
                    {
                        string line = streamReader.ReadLine();

                        if (첫줄)
                        {
                            첫줄 = false;
                            continue;
                        }

                        if (string.IsNullOrWhiteSpace(line))
                        {
                            continue;
                        }


                        List<string> values = SplitCsvLine(line);

                        // Rows with fewer than eight fields are dropped without notice, and extra
                        // fields are ignored.
                        if (values.Count < 8)
                        {
                            continue;
                        }

                        // An unparsable price stops the whole import. The exception is caught
                        // below, and the rows already read are still returned.
                        if (!double.TryParse(values[2].Replace(g.qf.냣냧(), null).Replace(g.qf.내(), g.qf.낹()), System.Globalization.CultureInfo.InvariantCulture, out double price))
                        {
                            throw new Exception(g.qf.냣낵());
                        }

                        // An empty id or vendor gives null and the row is skipped; a vendor with
                        // no matching symbol gives an empty list, so the row adds nothing.
                        var symbols = GetSymbols(values[0], values[1]);
                        if (symbols == null)
                        {
                            continue;
                        }
                        string comment = values[3];
                        bool customStyle = ParseBool(values[4]);
                        var font = ParseFont(values[5]);
                        var 폰트색 = ParseColor(values[6]);
                        var 배경색 = ParseColor(values[7]);

                        foreach (var symbol in symbols)
                        {
                            // If this call returns false, a new ScalperSymbolComments is made; in
                            // either case it is stored back into CacheBySymbol at the end of the
                            // loop.
                            if (!command.낿(symbol, out ScalperSymbolComments 코멘트캐시))
                            {
                                코멘트캐시 = new ScalperSymbolComments(symbol);
                            }

                            // Each price maps to a one-entry SortedList keyed by that same price.
                            // A repeated symbol and price reuses the existing ScalperComment
                            // instead of adding another.
                            if (!코멘트캐시.CommentsByPrice.ContainsKey(price))
                            {
                                코멘트캐시.CommentsByPrice[price] = new SortedList<double, ScalperComment>();
                                var 코멘트 = new ScalperComment(price);
                                코멘트캐시.CommentsByPrice[price][price] = 코멘트;
                            }

                            코멘트캐시.CommentsByPrice[price][price].낿(price, customStyle, comment, font, 
                                폰트색,
                                배경색);

                            command.CacheBySymbol[symbol] = 코멘트캐시;
                        }

                    }

                    message = g.qf.냣났();
                }
                catch (Exception ex)
                {
                    message = g.qf.냣넑() + ex.Message;
                    // A failure part way through the file returns the partly filled cache, not
                    // null, together with the error message.
                    return command;
                }
                finally
                {
                    InProcess = false;
                }
            }

            return command;
        }

        /// <summary>
        /// Splits on commas outside double quotes and drops the quotes; inside quotes, a doubled
        /// quote becomes one quote character. For example, a,"b,""c""",d gives the fields a, b,"c"
        /// and d, and a trailing comma yields a final empty field.
        /// </summary>
        private List<string> SplitCsvLine(string line)
        {
            List<string> result = new List<string>();
            StringBuilder current = new StringBuilder();
            bool inQuotes = false;

            for (int i = 0; i < line.Length; i++)
            {
                char c = line[i];

                if (c == '"')
                {
                    if (inQuotes && i + 1 < line.Length && line[i + 1] == '"')
                    {
                        current.Append('"');
                        i++;  // 다음 따옴표는 건너뜀
                    }
                    else
                    {
                        inQuotes = !inQuotes;
                    }
                }
                else if (c == ',' && !inQuotes)
                {
                    result.Add(current.ToString());
                    current.Clear();
                }
                else
                {
                    current.Append(c);
                }
            }

            // The last field has no comma after it, so it is added here; an empty line therefore
            // gives one empty field.
            result.Add(current.ToString());

            return result;
        }

        /// <summary>
        /// A null font gives an empty field, which ParseFont turns back into null. The size uses
        /// invariant culture, and style and unit are written as their integer values.
        /// </summary>
        private string Font(System.Drawing.Font font)
        {
            return font != null
                ? $"{font.Name}{g.qf.내()}{font.Size.ToString(System.Globalization.CultureInfo.InvariantCulture)}{g.qf.내()}{(int)font.Style}{g.qf.내()}{(int)font.Unit}"
                : string.Empty;
        }

        /// <summary>
        /// Color.Empty gives an empty field, which ParseColor turns back into Color.Empty; the
        /// channels are written in R, G, B, A order.
        /// </summary>
        private string Color(System.Drawing.Color color)
        {

            return !color.IsEmpty
                ? $"{color.R}{g.qf.내()}{color.G}{g.qf.내()}{color.B}{g.qf.내()}{color.A}"
                : string.Empty;
        }

        public List<Symbol> GetSymbols(string 심볼Id, string 커넥터)
        {
            if (string.IsNullOrEmpty(심볼Id) || string.IsNullOrEmpty(커넥터))
            {
                return null;
            }

            List<Symbol> list = new List<Symbol>();
            // One row can resolve to several symbols, one for each connection whose vendor name
            // matches, each looked up by the same symbol id.
            foreach (Connection 커넥션정보 in Core.Instance.Connections.All.Where(a => a.Info.VendorName == 커넥터))
            {
                GetSymbolRequestParameters 심볼Parameters = new GetSymbolRequestParameters { SymbolId = 심볼Id };
                Symbol 심볼 = Core.Instance.GetSymbol(심볼Parameters, 커넥션정보.Id);
                if (심볼 != null)
                {
                    list.Add(심볼);
                }
            }

            return list;
        }

        public bool ParseBool(string vlaue)
        {
            if (string.IsNullOrEmpty(vlaue) || !bool.TryParse(vlaue, out bool result)) { return false; }
            return result;
        }

        public System.Drawing.Font ParseFont(string vlaue)
        {
            if (string.IsNullOrEmpty(vlaue)) { return null; }
            // Whatever the variable names say, the first three commas split the value into name,
            // size, style and unit, in that order. The field can hold commas only if it was quoted
            // in the file, because SplitCsvLine splits on unquoted commas. An unparsable size
            // leaves size at 0.
            int unitStart = vlaue.IndexOf(ValueSeparator);
            int styleStart = vlaue.IndexOf(ValueSeparator, unitStart + 1);
            int sizeStart = vlaue.IndexOf(ValueSeparator, styleStart + 1);

            string name = vlaue.Substring(0, unitStart);
            string sizeString = vlaue.Substring(unitStart + 1, styleStart - unitStart - 1);
            string styleString = vlaue.Substring(styleStart + 1, sizeStart - styleStart - 1);
            string unitString = vlaue.Substring(sizeStart + 1, vlaue.Length - sizeStart - 1);
            float.TryParse(sizeString, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out float size);

            return new System.Drawing.Font(
                name,
                size, (System.Drawing.FontStyle)int.Parse(styleString),
                (System.Drawing.GraphicsUnit)int.Parse(unitString));
        }

        private System.Drawing.Color ParseColor(string vlaue)
        {
            if (string.IsNullOrEmpty(vlaue)) { return System.Drawing.Color.Empty; }
            int rEnd = vlaue.IndexOf(ValueSeparator);
            int gEnd = vlaue.IndexOf(ValueSeparator, rEnd + 1);
            int bEnd = vlaue.IndexOf(ValueSeparator, gEnd + 1);
            // Alpha comes last in the text but first in FromArgb, so 10,20,30,255 gives A 255, R
            // 10, G 20 and B 30.
            return System.Drawing.Color.FromArgb(
                int.Parse(vlaue.Substring(bEnd + 1, vlaue.Length - bEnd - 1)),
                int.Parse(vlaue.Substring(0, rEnd)),
                int.Parse(vlaue.Substring(rEnd + 1, gEnd - rEnd - 1)),
                int.Parse(vlaue.Substring(gEnd + 1, bEnd - gEnd - 1)));
        }
    }
}
