using System.IO;
using System.Linq;
using TradingPlatform.PresentationLayer.Exporting;

namespace PlatformHost.Tests;

public class ExporterManagerTests
{
    private static ExporterParams Table(string path) => new()
    {
        FilePath = path,
        exporterData = new ExporterData
        {
            PanelName = "Orders",
            Columns =
            {
                new ExporterColumn { Header = "Symbol", Visible = true, ColumnValueType = ColumnValueType.Unknown },
                new ExporterColumn { Header = "Price", Visible = true, ColumnValueType = ColumnValueType.Numeric },
            },
            Rows =
            {
                new ExporterRow { Cells = { new ExporterCell { Value = "EUR/USD", FormattedValue = "EUR/USD" }, new ExporterCell { Value = 1.25, FormattedValue = "1.25" } } },
            },
        },
    };

    [Fact]
    public void Inintialize_loads_the_exporters_of_the_program_folder_and_exports_a_table_through_each()
    {
        var manager = new ExporterManager();
        manager.Inintialize();

        var names = manager.GetAllExporters().Select(e => e.Name).ToArray();
        Assert.Contains("Csv Exporter", names);
        Assert.Contains("Html Exporter", names);

        string dir = Path.Combine(Path.GetTempPath(), "PlatformHost.Tests." + Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        try
        {
            string csv = Path.Combine(dir, "orders.csv");
            manager.Export("Csv Exporter", Table(csv), out string csvError);
            Assert.Null(csvError);
            string[] lines = File.ReadAllLines(csv);
            Assert.Contains("Symbol", lines[0]);
            Assert.Contains("Price", lines[0]);
            Assert.Contains("EUR/USD", lines[1]);
            Assert.Contains("1.25", lines[1]);

            string html = Path.Combine(dir, "orders.html");
            manager.Export("Html Exporter", Table(html), out _);
            string page = File.ReadAllText(html);
            Assert.Contains("EUR/USD", page);
            Assert.Contains("<table", page);
        }
        finally
        {
            Directory.Delete(dir, true);
        }
    }

    [Fact]
    public void Export_by_an_unknown_name_throws()
    {
        var manager = new ExporterManager();
        manager.Inintialize();

        Assert.Throws<System.Collections.Generic.KeyNotFoundException>(() => manager.Export("No such exporter", Table("unused.csv"), out _));
    }
}
