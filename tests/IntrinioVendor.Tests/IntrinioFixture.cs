using Intrinio.SDK.Client;
using Intrinio.SDK.Model;
using IntrinioServer;
using TradingPlatform.BusinessLayer;

namespace IntrinioVendor.Tests;

/// <summary>
/// One replacement Intrinio service for all tests, the core initialized from the output folder (which holds the
/// vendor part), and one connected Intrinio connection. The SDK is pointed at the service by INTRINIO_BASE_PATH.
/// </summary>
public sealed class IntrinioFixture : IDisposable
{
    public const string VendorName = "Intrinio";
    public const string Token = "valid-token";

    public IntrinioTestServer Server { get; } = new();
    public Connection Connection { get; }

    public IntrinioFixture()
    {
        Environment.SetEnvironmentVariable(Configuration.BasePathVariable, Server.BasePath);
        Server.AddApiKey(Token);
        Server.AddCurrency(new ForexCurrency { Code = "EUR", Name = "Euro" });
        Server.AddCurrency(new ForexCurrency { Code = "USD", Name = "US Dollar" });
        Server.AddPair(new ForexPair { Code = "EURUSD", BaseCurrency = "EUR", QuoteCurrency = "USD" });
        Server.AddSecurity(new Security { Id = "sec_AAA", Ticker = "AAA", Name = "Alpha Apparel Inc", Code = "EQS", Currency = "USD", RoundLotSize = 100, Figi = "FIGI000AAA" });
        Server.AddSecurity(new Security { Id = "sec_BBB", Ticker = "BBB", Name = "Beta Bakeries Corp", Code = "ETF", Currency = "USD" });
        Server.AddStockMarketIndex(new IndexDetails { Id = "idx_ALP", Symbol = "$ALP", Name = "Alpha Composite", Country = "US" });

        Core.Instance.Initialize();
        Connection = CreateConnection(Token);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>A connection made from the connection the vendor lists, with the user's token.</summary>
    public static Connection CreateConnection(string token)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == VendorName);
        var userSettings = new List<SettingItem>
        {
            new SettingItemGroup("#10.General", new List<SettingItem> { new SettingItemPassword("Token", new PasswordHolder(token)) })
        };
        return Core.Instance.Connections.CreateConnection(info, userSettings);
    }

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class IntrinioCollection : ICollectionFixture<IntrinioFixture>
{
    public const string Name = "Intrinio";
}
