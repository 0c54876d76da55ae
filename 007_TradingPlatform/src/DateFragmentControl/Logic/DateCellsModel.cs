/*
 * Splits a DateTime into an ordered list of editable value cells and fixed separator cells,
 * following the current culture's date and time patterns, so a text control can edit one field at
 * a time. Fill rebuilds the list from a value for the chosen DatePickerFormat. GetText joins the
 * cell values into the displayed string, and GetCellAtPosition, FindCell and GetCellRange map
 * between character offsets in that string and cells. GetShiftedValue parses that same text back
 * into a DateTime and steps one field. SelectCell and ClearSelection keep the selected cell and
 * its Status in step, and Fill clears the selection because it replaces every cell.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using TradingPlatform.BusinessLayer;

namespace DateFragmentControl.Logic
{
    internal sealed class DateCellsModel
    {
        /// <summary>
        /// Goes only between the date cells and the time cells in the Long and LongDateTime
        /// layouts.
        /// </summary>
        private readonly string dateTimeSeparator;

        /// <summary>
        /// The cell currently marked Selected. Every path that sets it casts it to ValueCell, so
        /// separator cells are never kept here.
        /// </summary>
        private DateCell selectedCell;

        private DatePickerFormat format;

        /// <summary>
        /// Order matters: concatenating the Value of each cell in list order gives the displayed
        /// text, and all offset lookups walk this list.
        /// </summary>
        private List<DateCell> cells;

        /// <summary>
        /// Records the value the cells were last built from in Fill.
        /// </summary>
        private DateTime lastCorrectValue;

        public DateCell SelectedCell
        {
            get
            {
                return selectedCell;
            }
            set
            {
                selectedCell = value;
            }
        }

        public DatePickerFormat Format
        {
            get
            {
                return format;
            }
            set
            {
                format = value;
            }
        }

        public List<DateCell> Cells
        {
            get
            {
                return cells;
            }
            set
            {
                cells = value;
            }
        }

        public DateTime LastCorrectValue
        {
            get
            {
                return lastCorrectValue;
            }
            set
            {
                lastCorrectValue = value;
            }
        }

        public DateCellsModel(DatePickerFormat format, string dateTimeSeparator = " ")
        {
            Cells = new List<DateCell>();
            Format = format;
            this.dateTimeSeparator = dateTimeSeparator;
        }

        /// <summary>
        /// Replaces the whole list rather than editing cells in place. Selection is cleared first
        /// so that no reference to a discarded cell survives. Long uses the short time pattern and
        /// LongDateTime uses the long one. A format not handled below leaves the list empty.
        /// </summary>
        internal void Fill(DateTime value)
        {
            Cells = new List<DateCell>();
            LastCorrectValue = value;
            ClearSelection();
            if (Format == DatePickerFormat.Short)
            {
                Cells.AddRange(CreateDateCells(value));
                return;
            }

            if (Format == DatePickerFormat.Long || Format == DatePickerFormat.LongDateTime)
            {
                bool longTime = Format == DatePickerFormat.LongDateTime;
                Cells.AddRange(CreateDateCells(value));
                Cells.Add(new DateCellTypes.SeparatorCell(dateTimeSeparator));
                Cells.AddRange(CreateTimeCells(value, longTime));
                return;
            }

            if (Format == DatePickerFormat.ShortTime || Format == DatePickerFormat.LongTime)
            {
                bool longTime = Format == DatePickerFormat.LongTime;
                Cells.AddRange(CreateTimeCells(value, longTime));
            }
        }

        /// <summary>
        /// Assumes the pattern and the formatted value split into the same number of pieces,
        /// because array2 is indexed with the same i and j as array.
        /// </summary>
        private List<DateCell> CreateTimeCells(DateTime value, bool longTime)
        {
            CultureInfo culture = Core.Instance.TimeUtils.CultureInfo;
            List<DateCell> list = new List<DateCell>();
            string text = (longTime ? culture.DateTimeFormat.LongTimePattern : culture.DateTimeFormat.ShortTimePattern);
            string text2 = (longTime ? value.ToString(culture.DateTimeFormat.LongTimePattern, culture) : value.ToString(culture.DateTimeFormat.ShortTimePattern, culture));
            string text3 = culture.DateTimeFormat.TimeSeparator;
            string text4 = text3;
            // When the culture's time pattern writes its separator as a quoted literal, the raw
            // separator is missing from the pattern. The pattern is then split on the quoted form,
            // while the formatted value, which has no quotes, is split on the bare separator.
            if (!text.Contains(text3))
            {
                text3 = ExtractQuotedSeparator(text);
                text4 = g.qf.냷() + text3 + g.qf.냷();
            }

            string[] array = text.Split(text4);
            string[] array2 = text2.Split(text3);
            for (int i = 0; i < array.Length; i++)
            {
                // A piece that holds a space, such as an hour field followed by a designator,
                // becomes several value cells with space separator cells between them.
                string[] array3 = array[i].Split(' ');
                string[] array4 = array2[i].Split(' ');
                if (array3.Length > 1)
                {
                    for (int j = 0; j < array3.Length; j++)
                    {
                        // For this one token, the cell text is built from the culture's AM or PM
                        // designator, chosen by value.Hour >= 12, instead of the formatted text.
                        if (array3[j] == g.qf.냎냭())
                        {
                            DateTimeFormatInfo dateTimeFormat = culture.DateTimeFormat;
                            list.Add(new DateCellTypes.ValueCell(array3[j], (value.Hour >= 12) ? dateTimeFormat.PMDesignator : dateTimeFormat.AMDesignator));
                        }
                        else
                        {
                            list.Add(new DateCellTypes.ValueCell(array3[j], array4[j]));
                        }

                        if (j != array3.Length - 1)
                        {
                            list.Add(new DateCellTypes.SeparatorCell(g.qf.냝()));
                        }
                    }
                }
                else
                {
                    list.Add(new DateCellTypes.ValueCell(array[i], array2[i]));
                }

                if (i != array.Length - 1)
                {
                    list.Add(new DateCellTypes.SeparatorCell(text3));
                }
            }

            return list;
        }

        /// <summary>
        /// Returns the text between the first two single quotes of the pattern.
        /// </summary>
        private string ExtractQuotedSeparator(string pattern)
        {
            int num = pattern.IndexOf('\'');
            int num2 = pattern.IndexOf('\'', num + 1);
            return pattern.Substring(num + 1, num2 - num - 1);
        }

        /// <summary>
        /// Both the pattern and the value are split on only the first character of DateSeparator.
        /// For example, the pattern "dd.MM.yyyy" with the value "05.03.2024" gives dd/05, ".",
        /// MM/03, ".", yyyy/2024.
        /// </summary>
        private List<DateCell> CreateDateCells(DateTime value)
        {
            CultureInfo culture = Core.Instance.TimeUtils.CultureInfo;
            List<DateCell> list = new List<DateCell>();
            string[] array = culture.DateTimeFormat.ShortDatePattern.ToString().Split(culture.DateTimeFormat.DateSeparator[0]);
            string[] array2 = value.ToString(culture.DateTimeFormat.ShortDatePattern, culture)
                .Split(culture.DateTimeFormat.DateSeparator[0]);
            for (int i = 0; i < array.Length; i++)
            {
                string[] array3 = array[i].Split(' ');
                string[] array4 = array2[i].Split(' ');
                if (array3.Length > 1)
                {
                    for (int j = 0; j < array3.Length; j++)
                    {
                        list.Add(new DateCellTypes.ValueCell(array3[j], array4[j]));
                        if (j != array3.Length - 1)
                        {
                            list.Add(new DateCellTypes.SeparatorCell(g.qf.냝()));
                        }
                    }
                }
                else
                {
                    list.Add(new DateCellTypes.ValueCell(array[i], array2[i]));
                }

                if (i != array.Length - 1)
                {
                    list.Add(new DateCellTypes.SeparatorCell(culture.DateTimeFormat.DateSeparator[0].ToString()));
                }
            }

            return list;
        }

        /// <summary>
        /// This string is the coordinate space used by GetCellAtPosition and GetCellRange.
        /// </summary>
        internal string GetText()
        {
            StringBuilder stringBuilder = new StringBuilder();
            foreach (DateCell cell in Cells)
            {
                stringBuilder.Append(cell.Value);
            }

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Returns the first value cell whose end offset in the joined text is at or past position.
        /// For the cells "12", "/", "05": position 2 gives the first cell and position 3 gives the
        /// third. Returns null when position is past the end of the text.
        /// </summary>
        internal DateCell GetCellAtPosition(int position)
        {
            StringBuilder stringBuilder = new StringBuilder();
            DateCell result = null;
            for (int i = 0; i < Cells.Count; i++)
            {
                stringBuilder.Append(Cells[i].Value);
                if (stringBuilder.Length >= position && !(Cells[i] is DateCellTypes.SeparatorCell))
                {
                    result = Cells[i];
                    break;
                }
            }

            return result;
        }

        internal void SelectCell(DateCell cell)
        {
            if (cell != null)
            {
                ClearSelection();
                SelectedCell = cell as DateCellTypes.ValueCell;
                (SelectedCell as DateCellTypes.ValueCell).Status = CellStatus.Selected;
            }
        }

        internal void ClearSelection()
        {
            if (SelectedCell != null)
            {
                (SelectedCell as DateCellTypes.ValueCell).Status = CellStatus.Normal;
            }

            SelectedCell = null;
        }

        /// <summary>
        /// A cell counts as selected only while its Status is something other than Normal.
        /// </summary>
        internal bool HasSelection()
        {
            if (SelectedCell == null)
            {
                return false;
            }

            if ((SelectedCell as DateCellTypes.ValueCell).Status == CellStatus.Normal)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Parses the current text rather than LastCorrectValue, so edits typed into cells take
        /// part. It tries the culture's general parse first and then three fixed patterns. It
        /// returns DateTime.MinValue when all of them fail, and callers must treat that value as a
        /// failure.
        /// </summary>
        internal DateTime GetShiftedValue(string cellFormat, int delta)
        {
            CultureInfo culture = Core.Instance.TimeUtils.CultureInfo;
            bool num = DateTime.TryParse(GetText(), culture.DateTimeFormat, DateTimeStyles.AdjustToUniversal, out var result);
            if (!num)
            {
                num = DateTime.TryParseExact(GetText(),
                    g.qf.냎너(),
                    culture, DateTimeStyles.AdjustToUniversal, out result);
            }

            if (!num)
            {
                num = DateTime.TryParseExact(GetText(),
                    g.qf.낧(),
                    culture, DateTimeStyles.AdjustToUniversal, out result);
            }

            if (!num)
            {
                num = DateTime.TryParseExact(GetText(),
                    g.qf.냁(),
                    culture, DateTimeStyles.AdjustToUniversal, out result);
            }

            if (!num)
            {
                return DateTime.MinValue;
            }

            DateTime result2 = result;
            // The first branch whose token is contained in cellFormat wins, so the order of these
            // checks decides which field moves. Each field rolls within its own range without
            // carrying into larger fields.
            if (cellFormat.Contains(g.qf.낭냑()))
            {
                // The day comes from the shifted date but the month stays fixed. Jan 31 + 1 gives
                // Feb 1, so day 1 and the result is Jan 1. Feb 1 - 1 gives Jan 31, which is
                // clamped to 28 in a non-leap year, so the result is Feb 28.
                DateTime dateTime = result.AddDays(delta);
                int num2 = DateTime.DaysInMonth(result.Year, result.Month);
                result2 = new DateTime(result.Year, result.Month, (dateTime.Day > num2) ? num2 : dateTime.Day, result.Hour, result.Minute,
                    result.Second);
            }
            else if (cellFormat.Contains(g.qf.넂()))
            {
                // The year is kept, so December + 1 gives January of the same year. Mar 31 + 1
                // gives Apr 30 by clamping to 30 days.
                DateTime dateTime2 = result.AddMonths(delta);
                int num3 = DateTime.DaysInMonth(result.Year, dateTime2.Month);
                result2 = new DateTime(result.Year, dateTime2.Month, (result.Day > num3) ? num3 : result.Day, result.Hour, result.Minute,
                    result.Second);
            }
            else if (cellFormat.Contains(g.qf.냎난()))
            {
                // The day is clamped to the new year's month length, so Feb 29, 2024 + 1 gives Feb
                // 28, 2025.
                DateTime dateTime3 = result.AddYears(delta);
                int num4 = DateTime.DaysInMonth(dateTime3.Year, result.Month);
                result2 = new DateTime(dateTime3.Year, result.Month, (result.Day > num4) ? num4 : result.Day, result.Hour, result.Minute, result.Second);
            }
            else if (cellFormat.Contains(g.qf.낭나()) || cellFormat.Contains(g.qf.냎냣()))
            {
                // Only the hour changes, taken modulo the day, so 23:00 + 1 gives 00:00 on the
                // same date.
                DateTime dateTime4 = result.AddHours(delta);
                result2 = new DateTime(result.Year, result.Month, result.Day, dateTime4.Hour, result.Minute, result.Second);
            }
            else if (cellFormat.Contains(g.qf.냎넎()))
            {
                DateTime dateTime5 = result.AddMinutes(delta);
                result2 = new DateTime(result.Year, result.Month, result.Day, result.Hour, dateTime5.Minute, result.Second);
            }
            else if (cellFormat.Contains(g.qf.냎너()))
            {
                // Each step moves twelve hours, which flips the half of the day while keeping the
                // date.
                DateTime dateTime6 = result.AddHours(delta * 12);
                result2 = new DateTime(result.Year, result.Month, result.Day, dateTime6.Hour, result.Minute, result.Second);
            }
            else if (cellFormat.Contains(g.qf.낱()))
            {
                DateTime dateTime7 = result.AddSeconds(delta);
                result2 = new DateTime(result.Year, result.Month, result.Day, result.Hour, result.Minute, dateTime7.Second);
            }

            return result2;
        }

        /// <summary>
        /// Matches by substring on the cell's format and is case-sensitive, so a shorter token also
        /// matches a longer format that contains it. Returns null when no value cell matches.
        /// </summary>
        internal DateCell FindCell(string cellFormat)
        {
            StringBuilder stringBuilder = new StringBuilder();
            for (int i = 0; i < Cells.Count; i++)
            {
                stringBuilder.Append(Cells[i].Value);
                if (!(Cells[i] is DateCellTypes.SeparatorCell))
                {
                    DateCellTypes.ValueCell obj = Cells[i] as DateCellTypes.ValueCell;
                    if (obj != null && obj.Format.Contains(cellFormat))
                    {
                        return obj;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the start and end offsets, in the GetText string, of the first matching value
        /// cell. When nothing matches, the loop runs to the end and the range of the last cell is
        /// returned. An empty list gives (0, 0).
        /// </summary>
        internal CellRange GetCellRange(string cellFormat)
        {
            int num = 0;
            int num2 = 0;
            for (int i = 0; i < Cells.Count; i++)
            {
                num = num2;
                num2 += Cells[i].Value.Length;
                if (!(Cells[i] is DateCellTypes.SeparatorCell))
                {
                    DateCellTypes.ValueCell obj = Cells[i] as DateCellTypes.ValueCell;
                    if (obj != null && obj.Format.Contains(cellFormat))
                    {
                        break;
                    }
                }
            }

            return new CellRange(num, num2);
        }
    }
}
