using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

namespace Panels.Tests;

/// <summary>The lookups' broker: one exchange, three equities and two accounts, listed on connect.</summary>
public class LookupTestVendor : Vendor
{
    public const string VENDOR_NAME = "Lookup test vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageExchange> GetExchanges(CancellationToken token) => [new() { Id = "XT", ExchangeName = "Test exchange" }];

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        => new[] { "ALPHA1", "ALPHA2", "BETA1" }.Select(n => new MessageSymbol(n) { Name = n, SymbolType = SymbolType.Equities, ExchangeId = "XT" }).ToList();

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => [new() { AccountId = "LK-MAIN", AccountName = "Main" }, new() { AccountId = "LK-HEDGE", AccountName = "Hedge" }];
}

/// <summary>Two strategies for the strategies lookup (the core's registry finds them in the loaded assemblies).</summary>
public class LookupAlphaStrategy : Strategy
{
    public LookupAlphaStrategy() => this.Name = "Lookup alpha";
}

public class LookupBetaStrategy : Strategy
{
    public LookupBetaStrategy() => this.Name = "Lookup beta";
}

[CollectionDefinition(nameof(LookupPanelsTests), DisableParallelization = true)]
public class LookupPanelsCollection;

/// <summary>The lookups list what the core holds; their connection is connected only while a test runs (others count
/// the connected accounts), so these tests run alone.</summary>
[Collection(nameof(LookupPanelsTests))]
public class LookupPanelsTests : IDisposable
{
    private readonly Connection connection;

    public LookupPanelsTests()
    {
        _ = TestMarket.Connection;   // the core is initialized
        this.connection = Core.Instance.Connections.All.FirstOrDefault(c => c.VendorName == LookupTestVendor.VENDOR_NAME)
            ?? Core.Instance.Connections.CreateConnection(new ConnectionInfo { Name = "Lookup tests", VendorName = LookupTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        Assert.True(this.connection.Connect().Success);
    }

    public void Dispose() => this.connection.Disconnect();

    private static List<string> Listed<T>(Plugin panel, string treeField = "LookUpTree")
    {
        var tree = (Tree)panel.GetType().GetField(treeField, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.FlattenHierarchy)!.GetValue(panel)!;
        try
        {
            return tree.AllNodes.Where(n => n.Tag is T).Select(n => n.Text).Order().ToList();
        }
        catch (Exception e) when (e is InvalidOperationException or NullReferenceException or ArgumentException)
        {
            return [];   // the lookup is filling the tree on its search task (a node list read while it grows)
        }
    }

    [Fact]
    public void The_symbols_lookup_lists_the_connections_symbols_and_the_search_narrows_them()
    {
        var panel = TablePanelHost.Open<SymbolsLookupPlugin.SymbolsLookupPlugin>("SymbolsLookupPlugin", new PluginParameters { { "SearchRequest", "ALPHA" } });

        // each connection's node is filled on its own search task: a read while another fills comes back empty
        Assert.True(SpinWait.SpinUntil(() => Listed<Symbol>(panel).SequenceEqual(["ALPHA1", "ALPHA2"]), 60000), string.Join(",", Listed<Symbol>(panel)));

        Headless.Raise(panel.Window.Browser, "search_input_text", "oninput", "alpha2");
        Assert.True(SpinWait.SpinUntil(() => Listed<Symbol>(panel).SequenceEqual(["ALPHA2"]), 60000), string.Join(",", Listed<Symbol>(panel)));
    }

    [Fact]
    public void The_accounts_lookup_lists_the_connections_accounts_and_the_search_narrows_them()
    {
        var panel = TablePanelHost.Open<AccountsLookupPlugin.AccountsLookupPlugin>("AccountsLookupPlugin", new PluginParameters { { "ConnectionId", this.connection.Id } });

        Assert.Equal(["Hedge", "Main"], Listed<Account>(panel));

        Headless.Raise(panel.Window.Browser, "search_input_text", "oninput", "mai");
        Assert.Equal(["Main"], Listed<Account>(panel));
    }

    [Fact]
    public void The_strategies_lookup_lists_the_strategies_and_the_search_narrows_them()
    {
        var panel = TablePanelHost.Open<ScriptsLookupPlugin.StrategiesLookupPlugin>("StrategiesLookupPlugin");
        List<string> Listed() => LookupPanelsTests.Listed<StrategyInfo>(panel, "tree").Where(n => n.StartsWith("Lookup")).ToList();

        Assert.Equal(["Lookup alpha", "Lookup beta"], Listed());

        Headless.Raise(panel.Window.Browser, "indicator_search", "oninput", "BETA");
        Assert.True(SpinWait.SpinUntil(() => Listed().SequenceEqual(["Lookup beta"]), 60000), string.Join(",", Listed()));
    }
}
