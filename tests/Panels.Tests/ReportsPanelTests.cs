using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace Panels.Tests;

/// <summary>A test broker serving one report: the balance of the account its "Account" parameter names.</summary>
public class ReportsTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels reports vendor";
    public const string ACCOUNT_ID = "REP-ACCOUNT";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 2500 } };

    public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        => new List<MessageReportType> { new() { Id = 7, Name = "Balance", Parameters = new List<SettingItem> { new SettingItemAccount("Account") } } };

    public override Report GenerateReport(ReportRequestParameters parameters)
    {
        var account = (Account)new SettingsHolder(parameters.ReportType.Settings)["Account"].Value;
        var report = new Report();
        report.AddColumn("Account", ComparingType.String);
        report.AddColumn("Balance", ComparingType.Double, ColouringModes.SignCells);
        var row = new ReportRow();
        row.AddCell(account.Id);
        row.AddCell(account.Balance);
        report.Rows.Add(row);
        return report;
    }

    internal static readonly Lazy<Connection> Connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Reports tests", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var connection = Core.Instance.Connections.CreateConnection(info);
        connection.Connect();
        Assert.True(connection.Connected);
        return connection;
    });
}

public class ReportsPanelTests
{
    private static T Field<T>(object panel, string name) => (T)panel.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;

    [Fact]
    public void The_panel_asks_the_vendor_for_the_report_of_the_chosen_account_and_shows_its_rows()
    {
        var connection = ReportsTestVendor.Connection.Value;
        var panel = TablePanelHost.Open<ReportsPanel.ReportsPanel>("ReportsPanel");

        // the connection's report types come from the vendor; choosing it selects its first report with the account filled in
        var connections = Field<DropDownViewController>(panel, "connectionSelector");
        connections.SelectedItem = connections.Items.Single(i => (string)i.Value == connection.Id);
        var report = Assert.IsType<ReportType>(Field<DropDownViewController>(panel, "reportSelector").SelectedItem.Value);
        Assert.Equal("Balance", report.Name);

        typeof(ReportsPanel.ReportsPanel).GetMethod("OnGetReportButtonClick", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, [null, EventArgs.Empty]);

        var table = Field<Table>(panel, "table");
        Assert.True(SpinWait.SpinUntil(() => table.RowsArray.Count == 1, 60000));
        var item = Assert.Single(table.RowsArray).item;
        Assert.Equal((ReportsTestVendor.ACCOUNT_ID, "2500"), (item.GetCellValue(0).formatted, item.GetCellValue(1).formatted));
        Assert.Equal(ColouringModes.SignCells, table.columns[1].ColouringMode);
    }
}
