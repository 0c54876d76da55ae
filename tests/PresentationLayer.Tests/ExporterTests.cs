using TradingPlatform.PresentationLayer.Exporting;
using CoreTimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace PresentationLayer.Tests;

public class ExporterTests
{
    private static ExporterParams CreateTable(string path)
    {
        var data = new ExporterData { PanelName = "Orders" };
        data.Columns.Add(new ExporterColumn { Header = "Symbol", ColumnValueType = ColumnValueType.StringType, Visible = true });
        data.Columns.Add(new ExporterColumn { Header = "Price", ColumnValueType = ColumnValueType.NumericType, Visible = true });
        data.Columns.Add(new ExporterColumn { Header = "Time", ColumnValueType = ColumnValueType.DateTime, Visible = true });

        var time = new DateTime(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc);
        var row = new ExporterRow();
        row.Cells.Add(new ExporterCell { Value = "EUR/USD", FormattedValue = "EUR/USD" });
        row.Cells.Add(new ExporterCell { Value = 1.25, FormattedValue = "1.25" });
        row.Cells.Add(new ExporterCell { Value = time, FormattedValue = null });
        data.Rows.Add(row);

        var row2 = new ExporterRow();
        row2.Cells.Add(new ExporterCell { Value = "A,B", FormattedValue = "A,B" });
        row2.Cells.Add(new ExporterCell { Value = double.NaN, FormattedValue = "" });
        row2.Cells.Add(new ExporterCell { Value = default(DateTime), FormattedValue = null });
        data.Rows.Add(row2);

        return new ExporterParams
        {
            exporterData = data,
            FilePath = path,
            DateTimePattern = "yyyy-MM-dd HH:mm:ss",
            SourceTimezone = CoreTimeZone.Utc,
            DestinationTimezone = CoreTimeZone.Utc,
        };
    }

    [Fact]
    public void CsvExporterWritesTableThatReadsBack()
    {
        var path = Path.Combine(Path.GetTempPath(), $"pl-test-{Guid.NewGuid():N}.csv");
        try
        {
            IExporter exporter = new ExporterCSV.ExporterCSV();
            exporter.Export(CreateTable(path), out string error);

            Assert.Null(error);
            var lines = File.ReadAllLines(path);
            Assert.Equal("Symbol,Price,Time,", lines[0]);
            Assert.Equal("EUR/USD,1.25,2024-05-06 07:08:09,", lines[1]);
            // a value holding the separator is quoted; NaN and an empty date give empty cells
            Assert.Equal("\"A,B\",,,", lines[2]);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void HtmlExporterWritesTableThatReadsBack()
    {
        var folder = Path.Combine(Path.GetTempPath(), $"pl-test-{Guid.NewGuid():N}");
        var path = Path.Combine(folder, "orders.html");
        try
        {
            IExporter exporter = new ExporterHtml.ExporterHtml();
            exporter.Export(CreateTable(path), out string error);

            // the stylesheet is not in the repository: the page is still written, and the error says so
            Assert.Equal("Cannot open exporttable css file", error);
            var html = File.ReadAllText(path);
            Assert.Contains("<th class='header_cell'>Price</th>", html);
            Assert.Contains("&nbsp EUR/USD </td>", html);
            Assert.Contains("&nbsp 2024-05-06 07:08:09 </td>", html);
            Assert.Contains("&nbsp A,B </td>", html);
        }
        finally
        {
            if (Directory.Exists(folder))
                Directory.Delete(folder, true);
        }
    }
}
