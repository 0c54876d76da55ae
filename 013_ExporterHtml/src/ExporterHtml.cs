/*
 * Builds a standalone HTML page from exported table data and writes it to the path in the export
 * parameters. Export inlines a stylesheet read from disk, adds a header block with an inline SVG
 * logo, the encoded file name and the current date, then appends the table markup produced by
 * TableToHTML and saves everything as UTF-8. TableToHTML first turns every row into a list of
 * strings, converting DateTime cells from the source to the destination time zone, and then emits
 * a header row and data rows with alternating row classes. Failures while reading the stylesheet
 * or writing the file are caught, logged and reported through the error out parameter. GetStyle
 * builds a separate stylesheet from the colors of the selected theme.
 */
namespace ExporterHtml
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Drawing;
    using Core = TradingPlatform.BusinessLayer.Core;
    using TradingPlatform.PresentationLayer.Exporting;
    using TradingPlatform.PresentationLayer.Plugins;
    using System.IO;
    using System.Net;

    /// <summary>
    /// Exporter that produces HTML; the three properties give the file dialog filter, the file
    /// extension and the display name.
    /// </summary>
    public sealed class ExporterHtml : IExporter
    {
        #region Properties
        /// <summary>
        /// Uses the "description|pattern" filter syntax of file dialogs.
        /// </summary>
        public string ExtensionWithComment => "HyperText Markup Language (*.html)|*.html";
        public string Extension => ".html";
        public string Name => "Html Exporter";
        #endregion 
        /// <summary>
        /// The error starts empty and is overwritten by each failure, so if both the stylesheet
        /// read and the file write fail, only the write message remains.
        /// </summary>
        public void Export(ExporterParams exporterParams, out string error)
        {
            var res = new StringBuilder();
            error = string.Empty;
            string sourceStyle = string.Empty;
            try
            {
                // If this read fails, sourceStyle stays empty and the page is still built and
                // written, only with an empty style element.
                sourceStyle = File.ReadAllText(FilesHelper.ExportTableCssFile);
            }
            catch(Exception e)
            {
                error = "Cannot open exporttable css file";
                Core.Instance.Loggers.Log(e, "Cannot open exporttable css file");
            }          

            res.Append("<!DOCTYPE html>");                                   
            res.Append("<style type=\"text/css\">");
            res.Append(sourceStyle);
            res.Append("</style>");
            res.Append("<body>");         
            
            // Opens the header block: a logo div with the inline SVG, then a description div whose
            // title div is left open so the file name can be inserted and closed below.
            res.Append("<div class=\"head\">" +
                                "<div class=\"logo\">" +
                                "<svg width=\"49\" height=\"49\" viewBox=\"0 0 49 49\" version=\"1.1\" xmlns=\"http://www.w3.org/2000/svg\" xmlns:xlink=\"http://www.w3.org/1999/xlink\">" +
                                "<g id=\"Canvas\" fill=\"none\">" +
                                "<rect width=\"49\" height=\"49\" fill=\"#E5E5E5\"></rect>" +
                                "<g id=\"Frame\" clip-path=\"url(#clip0)\">" +
                                "<rect width=\"1440\" height=\"830\" fill=\"white\" transform=\"translate(-40 -35)\"></rect>" +
                                    "<g id=\"logo_2-02\">" +
                                        "<g id=\"Group\">" +
                                            "<g id=\"Group_2\">" +
                                                "<g id=\"Vector\">" +
                                                "<path d=\"M 24.3569 8.67203L 33.8826 12.9777L 33.8826 10.1275L 24.3569 5.27599L 14.8312 10.1275L 14.8312 12.9777L 24.3569 8.67203ZM 10.3698 16.4951L 10.3698 19.5272L 24.3569 14.7364L 38.344 19.5272L 38.344 16.4951L 24.3569 10.6733L 10.3698 16.4951ZM 24.3569 0C 10.9124 0 0 10.9765 0 24.5C 0 38.0235 10.9124 49 24.3569 49C 37.8014 49 48.7138 38.0235 48.7138 24.5C 48.7138 10.9765 37.8014 0 24.3569 0ZM 38.2838 40.6918L 38.2838 29.3515L 30.6873 28.4418L 30.6873 44.9975C 29.9035 45.2401 29.1198 45.422 28.336 45.604L 28.336 25.7129L 38.344 27.3502L 38.344 21.1646L 24.3569 16.8589L 10.3698 21.1646L 10.3698 27.3502L 20.3778 25.7129L 20.3778 45.604C 19.594 45.422 18.75 45.2401 18.0265 44.9975L 18.0265 28.4418L 10.3698 29.3515L 10.3698 40.6918C 5.90836 36.75 3.07476 30.9889 3.07476 24.5606C 3.07476 12.7351 12.6005 3.15347 24.3569 3.15347C 36.1133 3.15347 45.6391 12.7351 45.6391 24.5606C 45.6391 30.9889 42.8055 36.75 38.2838 40.6918Z\" fill=\"#0782A0\"></path>" +
                                                "</g>" +
                                            "</g>" +
                                        "</g>" +
                                    "</g>" +
                                "</g>" +
                                "</g>" +
                                "<defs>" +
                                    "<clipPath id=\"clip0\">" +
                                    "<rect width=\"1440\" height=\"830\" fill=\"white\" transform=\"translate(-40 -35)\"></rect>" +
                                    "</clipPath>" +
                                "</defs>" +
                                "</svg></div>" +
                                "<div class=\"description\">"+
                                    "<div class=\"title\">");
            // Only the file name is shown, not the directory, and it is HTML-encoded so characters
            // such as < or & in the name cannot break the markup.
            res.Append(WebUtility.HtmlEncode(Path.GetFileName(exporterParams.FilePath)));
            res.Append("</div>" +
                "<div class=\"date\">");
            // Local machine date in the current culture's short format; it does not use the
            // destination time zone applied to table cells.
            res.Append(DateTime.Now.ToShortDateString());
            res.Append("</div></div></div>");
            res.Append(TableToHTML(exporterParams));                                             
            res.Append("</body></html>");

            try
            {
                // The target directory is created first because File.WriteAllText does not create
                // missing folders.
                var dir = Path.GetDirectoryName(exporterParams.FilePath);
                if (!Directory.Exists(dir))
                {
                    Directory.CreateDirectory(dir);
                }
                // Replaces any existing file; Encoding.UTF8 also writes a byte order mark at the
                // start.
                File.WriteAllText(exporterParams.FilePath, res.ToString(), Encoding.UTF8);
            }
            catch(Exception e)
            {
                error = "Error exportion HTML";
                Core.Instance.Loggers.Log(e, "Error exportion HTML");
            }
        }
        #region Functions
        /// <summary>
        /// Works in two passes: first every row is converted to strings, then the header and the
        /// collected rows are written as table markup.
        /// </summary>
        public static string TableToHTML(ExporterParams exporterParams)
        {
            var res = new StringBuilder();
            // With border false, the table tag gets only its class attribute and no inline border
            // style.
            var border = false; 
            res.Append("<table class ='table'" + (border ? "style='border:1px;'" : "") + " >");
            // Headers come from every column, independent of how many cells each row has.
            var headers = exporterParams.exporterData.Columns.Select(c => c.Header).ToList();
            List<List<string>> rows = new List<List<string>>();
            foreach (var row in exporterParams.exporterData.Rows)
            {                
                var cells = new List<string>();
                // Cell i is read against column i, so each row must not have more cells than there
                // are columns, or the column lookup throws.
                for (int i = 0; i < row.Cells.Count; i++)
                {                  
                    // Only DateTime columns whose cell holds an actual non-default DateTime are
                    // reformatted; every other cell falls through to its FormattedValue.
                    if (exporterParams.exporterData.Columns[i].ColumnValueType == ColumnValueType.DateTime)
                    {
                        var valObj = row.Cells[i].Value;
                        // default(DateTime) is treated as an empty value and is shown with its
                        // FormattedValue instead of being converted.
                        if (valObj is DateTime date && date != default(DateTime))
                        {
                            var utcTime = date;
                            // Values already marked UTC are used as they are; Local or Unspecified
                            // values are read as times in SourceTimezone and converted to UTC
                            // first.
                            if (date.Kind != DateTimeKind.Utc)
                            {
                                utcTime = Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(date, exporterParams.SourceTimezone);
                            }
                            var newTime = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(utcTime, exporterParams.DestinationTimezone);
                            // The kind is reset to Unspecified because the DateTimeOffset
                            // constructor throws when a UTC or Local value is paired with an
                            // offset that does not match its kind.
                            var newLittleTime = new DateTime(newTime.Ticks, DateTimeKind.Unspecified);
                            // The offset is the zone's BaseUtcOffset, its standard offset with no
                            // daylight-saving adjustment; for a zone with base +02:00 and a
                            // pattern ending in zzz, the text ends in +02:00 all year.
                            var timeOffset = new DateTimeOffset(newLittleTime, exporterParams.DestinationTimezone.TimeZoneInfo.BaseUtcOffset);
                            cells.Add(timeOffset.ToString(exporterParams.DateTimePattern));
                            // Skips the FormattedValue fallback so the cell is added only once.
                            continue;
                        }
                    }

                    cells.Add(row.Cells[i].FormattedValue);
                }
                // Rows without cells are dropped so they produce no empty tr elements.
                if (cells.Count > 0)
                {
                    rows.Add(cells);
                }
            }

            //header
            res.Append("<tr class='headerRow'>");
            foreach (var header in headers)
            {
                res.Append("<th class='header_cell'>");
                // Header text is encoded so column names containing markup characters display as
                // plain text.
                res.Append(WebUtility.HtmlEncode(header) + "</th>");
            }
            res.Append("</tr>");
            //Content
            var index = 0;
            foreach (var cells in rows)
            {
                // The counter starts at 0, so the first, third, fifth and later odd-numbered data
                // rows get the alternateRow class.
                res.Append(index++%2==0? "<tr class='alternateRow'>" : "<tr>");
                foreach (var cell in cells)
                {
                    res.Append("<td class='string_cell'>");
                    // The cell text is encoded, while the leading non-breaking space entity and
                    // trailing space are literal markup that pads the content.
                    res.Append("&nbsp " + WebUtility.HtmlEncode(cell) + " </td>");
                }
                res.Append("</tr>");
            }
            res.Append("</table>");
            // Two line breaks follow the table before the body is closed.
            res.Append("<BR><BR>");
            return res.ToString();
        }
        #endregion
        #region Style
        /// <summary>
        /// Builds a full style element whose class names match those TableToHTML emits (table,
        /// headerRow, header_cell, string_cell, alternateRow) plus a few others; theme colors are
        /// read on each call and turned into HTML color strings by ColorTranslator.ToHtml, which
        /// gives a color name for known colors and #RRGGBB otherwise.
        /// </summary>
        private static string GetStyle()
        {
            return "<style type=\"text/css\">" +
                            "    body{   " +
                            "font-family:Tahoma, Verdana;   " +
                            "font-size:11px;" +
                            "}" +
                            "    .table{" +
                            "\tfont-size: 11px;" +
                            "\tfont-weight: normal;" +
                            "\tcolor: " + System.Drawing.ColorTranslator.ToHtml(Color.FromArgb(84, 93, 100)) + ";" +
                            "\tbackground-color: " + System.Drawing.ColorTranslator.ToHtml(Application.Instance.Themes.SelectedTheme.SecondaryBackColor) + ";" +
                            "\tborder-spacing: 1px;   " +
                            "border-collapse: collapse;   " +
                            "border:1px solid #232323;" +
                            "}" +
                            "   .headerRow{" +
                            "\tfont-size: 11px;" +
                            "\tfont-weight: bold;" +
                            "\tcolor: " + System.Drawing.ColorTranslator.ToHtml(Application.Instance.Themes.SelectedTheme.PrimaryTextColor) + ";" +
                            "\tbackground-color: " + System.Drawing.ColorTranslator.ToHtml(Application.Instance.Themes.SelectedTheme.PrimaryBackColor) + ";" +
                            "\t}" +
                            ".tableCaption" +
                            "\t{\tfont-size: 11px;" +
                            "\tfont-weight: bold;" +
                            "\t\tpadding-top: 5px;" +
                            "\t\tpadding-left: 0px;" +
                            "\t\tpadding-right: 7px;" +
                            "\t\tpadding-bottom: 5px;" +
                            "\t\ttext-align:left;" +
                            "\t\tborder:0px solid #232323;               " +
                            "border-spacing: 0px;\t}          " +
                            ".header_cell" +
                            "{\tpadding-top: 3px;" +
                            "\tpadding-left: 7px;" +
                            "\tpadding-right: 7px;" +
                            "\tpadding-bottom: 3px;" +
                            "\ttext-align:center;" +
                            "   border:1px solid #232323;}             " +
                            ".string_cell" +
                            "{\tpadding-top: 3px;" +
                            "\tpadding-left: 3px;" +
                            "\tpadding-right: 3px;" +
                            "\tpadding-bottom: 3px;" +
                            "\ttext-align:left;" +
                            "   border:1px solid #232323;}       " +
                            ".comment_cell" +
                            "{\tpadding-top: 3px;" +
                            "\tpadding-left: 0px;" +
                            "\tpadding-right: 3px;" +
                            "\tpadding-bottom: 3px;" +
                            "\ttext-align:left;" +
                            "   border:0px solid #232323;}       " +
                            ".int_cell" +
                            "{\tpadding-top: 3px;" +
                            "\tpadding-left: 3px;" +
                            "\tpadding-right: 3px;" +
                            "\tpadding-bottom: 3px;" +
                            "\ttext-align:right;" +
                            "   border:1px solid #232323;}      " +
                            ".alternateRow" +
                            "{\tbackground-color: " + System.Drawing.ColorTranslator.ToHtml(Application.Instance.Themes.SelectedTheme.SecondaryBackColor) + ";}           " +
                            "</style>";
        }
        #endregion
    }
}
