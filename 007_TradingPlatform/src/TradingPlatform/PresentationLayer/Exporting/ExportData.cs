/*
 * Plain data holders carry a table export: ExporterData keeps the panel name plus a list of
 * ExporterColumn headers and a list of ExporterRow rows, each row holding ExporterCell values.
 * ExporterParams wraps that data together with the file path, overwrite flag, separator, date/time
 * pattern and optional source and destination time zones. ExporterSeparatorItem pairs a separator
 * string with a readable name, offers four predefined items and orders items by separator text.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace TradingPlatform.PresentationLayer.Exporting
{
    /// <summary>
    /// A cell keeps both the display text and the raw value side by side, and neither is filled in
    /// here.
    /// </summary>
    public class ExporterCell
    {
        public string FormattedValue;
        public object Value;
    }

    public class ExporterColumn
    {
        public string Header;
        public bool Visible;

        public ColumnValueType ColumnValueType;
        /// <summary>
        /// The mapping goes from the table's sort rule to the export value type: Alfavit gives
        /// StringType, Numeric gives NumericType and Date gives DateTime. Any other rule leaves the
        /// switch and falls back to NumericType.
        /// </summary>
        public static ColumnValueType ConvertTableToCellValueType(
            AdvancedDataGridViewTextBoxColumnSortRule tableComparingType)
        {
            switch (tableComparingType)
            {
                case AdvancedDataGridViewTextBoxColumnSortRule.Alfavit: // string
                    return ColumnValueType.StringType;
                case AdvancedDataGridViewTextBoxColumnSortRule.Numeric:
                    return ColumnValueType.NumericType;
                case AdvancedDataGridViewTextBoxColumnSortRule.Date:
                    return ColumnValueType.DateTime;
            }
            return ColumnValueType.NumericType;
        }
    }

    public class ExporterData
    {
        public List<ExporterColumn> Columns;
        public List<ExporterRow> Rows;
        public string PanelName;
        /// <summary>
        /// The constructor always starts with empty, non-null Columns and Rows lists, so callers
        /// can Add to them straight away.
        /// </summary>
        public ExporterData()
        {
            this.Columns = new List<ExporterColumn>();
            this.Rows = new List<ExporterRow>();
        }
    }

    public class ExporterParams
    {
        public ExporterData exporterData;


        /// <summary>
        /// Defaults to true unless the caller clears it.
        /// </summary>
        public bool OverrideFile = true;
        public ExporterSeparatorItem SeparatorItem;
        public string FilePath;
        /// <summary>
        /// The default is built separately for each instance from CurrentCulture at construction,
        /// so a later culture change does not alter an existing object. For example, in en-US
        /// "M/d/yyyy" plus " " plus "h:mm:ss tt" gives "M/d/yyyy h:mm:ss tt".
        /// </summary>
        public string DateTimePattern = 
            // default DateTime value
            System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern +
            " " + System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern;

        public TradingPlatform.BusinessLayer.TimeZone? SourceTimezone;
        public TradingPlatform.BusinessLayer.TimeZone? DestinationTimezone;
    }

    public class ExporterRow
    {
        public List<ExporterCell> Cells;
        public ExporterRow()
        {
            this.Cells = new List<ExporterCell>();
        }
    }

	/// <summary>
    /// Defines logic to support comparison between objects of ExporterSeparatorItem type.
    /// The class implements IComparable interface.
    /// </summary>
    public class ExporterSeparatorItem : IComparable
    {
        /// <summary>
        /// Both properties have private setters, so only the constructor assigns them.
        /// </summary>
        public string Separator { get; private set; }       // user's char input
        public string FormattedName { get; private set; }   // human readable format

        public static ExporterSeparatorItem Comma = new(",", "comma");
        public static ExporterSeparatorItem Semicolon = new(";", "semicolon");
        public static ExporterSeparatorItem Tab = new("\t", "tab");
        public static ExporterSeparatorItem Whitespace = new(" ", "whitespace");

        public ExporterSeparatorItem(string separator, string formattedName)
        {
            Separator = separator;
            FormattedName = formattedName;
        }

        /// <summary>
        /// Items are ordered by their Separator strings alone, so two items with the same separator
        /// and different names compare as 0. A null argument returns 1, which puts null before this
        /// item. Any other type throws ArgumentException.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj == null) return 1;

            if (obj is ExporterSeparatorItem)
            {
                return Separator.CompareTo(((ExporterSeparatorItem)obj).Separator);
            }

            throw new ArgumentException("The item to compare is not a valid ExporterSeparatorItem");
        }
    }
}
