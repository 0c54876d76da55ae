/*
 * Writes an export table to a delimited text file. Export builds the whole text in memory: one
 * header line from the column headers, then one line per row. It formats each cell by its column's
 * value type and passes it through FormatCell, which adds the separator after it. It then writes
 * the text to the target path, either replacing or appending, and reports any exception through
 * its error out parameter instead of throwing.
 */
namespace ExporterCSV
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Exporting;
    using System;
    using System.Text;
    using System.IO;

    public sealed class ExporterCSV : IExporter
    {
        /// <summary>
        /// The text before the pipe is the description and the text after it is the match pattern,
        /// in the file-dialog filter form.
        /// </summary>
        public string ExtensionWithComment
        {
            get
            {
                return "Comma-Separated Values (*.csv)|*.csv";
            }
        }

        public string Extension
        {
            get
            {
                return ".csv";
            }
        }

        public string Name
        {
            get
            {
                return "Csv Exporter";
            }
        }

        public ExporterSeparatorItem DefaultSeparatorItem
        {
            get
            {
                return ExporterSeparatorItem.Comma;
            }
        }
        /// <summary>
        /// On success error ends as null; on any exception it holds the exception message and the
        /// failure is logged, so callers should check error rather than catch.
        /// </summary>
        public void Export(ExporterParams exporterParams, out string error)
        {
            try
            {
                error = null;
                StringBuilder stringBuilder = new StringBuilder();

                // A missing separator choice in the parameters falls back to the comma default.
                var separator = exporterParams.SeparatorItem?.Separator ?? this.DefaultSeparatorItem.Separator;
                foreach(var x in exporterParams.exporterData.Columns)
                {
                    stringBuilder.Append(FormatCell(x.Header, separator));
                }

                stringBuilder.Append(Environment.NewLine);
                foreach (var row in exporterParams.exporterData.Rows)
                {
                    // Cells are matched to columns by position, so cell i takes its value type
                    // from column i.
                    for (int i = 0; i < row.Cells.Count; i++)
                    {
                        var columnValueType = exporterParams.exporterData.Columns[i].ColumnValueType;

                        switch (columnValueType)
                        {
                            case ColumnValueType.Unknown:
                                {
                                    stringBuilder.Append(FormatCell(row.Cells[i].FormattedValue, separator));
                                    continue;
                                }

                            case ColumnValueType.Numeric:
                                {
                                    object value = row.Cells[i].Value;
                                    // NaN doubles become an empty field, so only the separator is
                                    // written.
                                    if (value is Double && Double.IsNaN((Double)value))
                                    {
                                        stringBuilder.Append(string.Empty + separator);
                                        continue;
                                    }
                                    // Decimal's ToString uses the current culture, so a value like
                                    // 1,5 next to a comma separator is quoted by FormatCell,
                                    // giving "1,5",.
                                    stringBuilder.Append(FormatCell(Convert.ToDecimal(row.Cells[i].Value).ToString(), separator));
                                    continue;
                                }

                            case ColumnValueType.Date:
                                {
                                    // A null date or the default DateTime becomes an empty field.
                                    if (row.Cells[i].Value == null || (row.Cells[i].Value is DateTime dt && dt == default(DateTime)))
                                    {
                                        stringBuilder.Append(separator);
                                        continue;
                                    }
                                    // A ready-made FormattedValue takes priority over converting
                                    // the raw DateTime.
                                    if (row.Cells[i].FormattedValue != null)
                                        stringBuilder.Append(FormatCell(row.Cells[i].FormattedValue, separator));
                                    else if (row.Cells[i].Value is DateTime date)
                                    {
                                        //conversion from source timezone to UTC
                                        DateTime dateTime = date;
                                        // Non-UTC values are treated as source-timezone times;
                                        // values already marked UTC skip this step.
                                        if (date.Kind != DateTimeKind.Utc)
                                        {
                                            dateTime = Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(date, exporterParams.SourceTimezone);
                                        }

                                        //conversion from UTC to destination timezone
                                        dateTime = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(dateTime, exporterParams.DestinationTimezone);
                                        // The Kind is reset to Unspecified because a
                                        // DateTimeOffset built from a Utc or Local DateTime with
                                        // an offset that doesn't match throws. The offset comes
                                        // from the destination zone's BaseUtcOffset.
                                        var offset = new DateTimeOffset(new DateTime(dateTime.Ticks, DateTimeKind.Unspecified), exporterParams.DestinationTimezone.TimeZoneInfo.BaseUtcOffset);
                                        stringBuilder.Append(FormatCell(offset.ToString(exporterParams.DateTimePattern), separator));
                                    }
                                    else
                                        stringBuilder.Append(FormatCell(row.Cells[i].Value?.ToString(), separator));

                                    continue;
                                }

                        }
                    }

                    stringBuilder.Append(Environment.NewLine);
                }

                // Appending writes another header line before the new rows.
                if (exporterParams.OverrideFile)
                {
                    File.WriteAllText(exporterParams.FilePath, stringBuilder.ToString(),Encoding.UTF8);
                }
                else
                {
                    File.AppendAllText(exporterParams.FilePath, stringBuilder.ToString(),Encoding.UTF8);
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
                Core.Instance.Loggers.Log(ex, "Error exporting csv");
            }
            return;
        }

        /// <summary>
        /// Returns the value followed by the separator, so every cell, including the last one in a
        /// row, ends with it. A null value gives just the separator, and a value that contains the
        /// separator is wrapped in double quotes.
        /// </summary>
        private string FormatCell(string value, string separator)
        {
            return (value == null ? string.Empty : (value.Contains(separator) ? "\"" + value + "\"" : value)) + separator;
        }
    }
}
