using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.ContextMenu;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace PresentationLayer.Tests;

/// <summary>The host's linking state (037 keeps the real one): last value per colour and scope.</summary>
public class TestLinkingManager : ILinkingManager
{
    private readonly Dictionary<(string, string), object> state = new();

    public LinkingScope[] AllScopes { get; } = { LinkingScope.Symbol, LinkingScope.Account };
    public LinkingColor[] AllColors { get; } = { new("Red", Color.Red), new("Green", Color.Green), new("Blue", Color.Blue) };

    public event EventHandler<LinkingParametersEventArgs>? StateChanged;
    public event EventHandler<LinkingEventArgs>? ColorUpdated;
    public event EventHandler<LinkingEventArgs>? ColorRemoved;

    public bool TryGetLinkingState(LinkingColor color, LinkingScope scope, out object value)
        => this.state.TryGetValue((color.Id, scope.Id), out value!);

    public void UpdateLinkingState(LinkingColor color, LinkingScope scope, object argument)
    {
        this.state[(color.Id, scope.Id)] = argument;
        this.StateChanged?.Invoke(this, new LinkingParametersEventArgs { LinkingColor = color, LinkingScope = scope, Argument = argument });
    }

    public void AddLinkingColor(string name, Color color) => throw new NotSupportedException();
    public void RemoveLinkingColor(string colorId) => ColorRemoved?.Invoke(this, new LinkingEventArgs());
    public void UpdateLinkingColor(string colorId, string name, Color color) => ColorUpdated?.Invoke(this, new LinkingEventArgs());
}

/// <summary>A panel with a symbol that links through the plugin service.</summary>
public class LinkedPlugin : Plugin, ILinkable
{
    private Symbol? symbol;

    public LinkingPluginService LinkingService { get; }

    public LinkedPlugin()
    {
        this.AllowCustomTitle = false;
        this.LinkingService = this.RegisterService<LinkingPluginService>();
    }

    public override Symbol CurrentSymbol
    {
        get => this.symbol!;
        set
        {
            if (Equals(this.symbol, value))
                return;
            this.symbol = value;
            this.PublishLinking(LinkingScope.Symbol, value);
        }
    }

    public LinkingState LinkingState => this.LinkingService.LinkingState;

    public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
    {
        add => this.LinkingService.LinkingStateChanged += value;
        remove => this.LinkingService.LinkingStateChanged -= value;
    }
}

public class LinkingTests
{
    [Fact]
    public void TwoPluginsInOneColourGroupShareTheSymbolSetOnOne()
    {
        TestApplication.Install();
        var red = TestApplication.Linking.AllColors[0];
        var green = TestApplication.Linking.AllColors[1];
        Symbol first = TestMarket.AddSymbol("LA"), second = TestMarket.AddSymbol("LB"), other = TestMarket.AddSymbol("LC");

        LinkedPlugin a = new(), b = new(), c = new();
        foreach (var plugin in new[] { a, b, c })
            plugin.PluginState = PluginState.InitializeApplication;

        a.CurrentSymbol = first;
        a.LinkingService.SelectedColor = red;      // a seeds the red group with its symbol
        b.LinkingService.SelectedColor = red;      // b joins and takes it
        c.CurrentSymbol = other;
        c.LinkingService.SelectedColor = green;    // another group

        Assert.Same(first, b.CurrentSymbol);

        a.CurrentSymbol = second;                  // set on one: the group follows
        Assert.Same(second, b.CurrentSymbol);
        Assert.Same(other, c.CurrentSymbol);

        b.CurrentSymbol = first;                   // either member publishes
        Assert.Same(first, a.CurrentSymbol);

        b.LinkingService.SelectedColor = null;     // unlinked: no longer follows
        a.CurrentSymbol = second;
        Assert.Same(first, b.CurrentSymbol);

        foreach (var plugin in new[] { a, b, c })
            plugin.LinkingService.Dispose();
    }

    [Fact]
    public void AScopeCheckedInTheMenuWhileLinkingIsDisabledIsTakenWithoutAColour()
    {
        TestApplication.Install();
        var plugin = new LinkedPlugin { PluginState = PluginState.InitializeApplication };
        plugin.LinkingService.AllowedScopes = [LinkingScope.Symbol, LinkingScope.Account];
        var items = new List<NativeMenuItem>();
        ((IHeaderContextMenuBuilder)plugin.LinkingService).BuildContextMenu(items);

        // no colour chosen ("Disabled"): the account scope is checked
        var account = items[0].Items.Single(i => Equals(i.Tag, LinkingScope.Account));
        account.Checked = true;
        account.Action(account);

        Assert.Null(plugin.LinkingState.SelectedColor);
        Assert.Contains(LinkingScope.Account, plugin.LinkingState.SelectedScopes);
        plugin.LinkingService.Dispose();
    }
}
