using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace BacktestVendors.Tests;

public sealed class BacktestResultTests
{
    [Fact]
    public void ASavedResultWithoutItsTradesStorageIsRefused()
    {
        History.InitializeCore();
        var folder = Path.Combine(Path.GetTempPath(), "backtest-" + Guid.NewGuid().ToString("N"));
        Serializer.SerializeXML(Path.Combine(folder, "snapshot.xml"), new List<IXElementSerialization> { History.Snapshot() });
        var connection = Core.Instance.Connections.CreateConnection(Core.Instance.Connections.CreateTechnicalConnectionInfo("Backtesting result", "BacktestResultVendor", new List<SettingItem>
        {
            new SettingItemString("DataDirectoryPath", folder),
            new SettingItemObject("HistorySource", new Dictionary<string, Symbol>())
        }));
        try
        {
            var result = connection.Connect();
            Assert.False(result.Success);
            Assert.Equal("Trades storage does not exist", result.Message);
            Assert.Empty(connection.BusinessObjects.Accounts);
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
            Directory.Delete(folder, true);
        }
    }
}
