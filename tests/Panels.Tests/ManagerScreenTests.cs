using TradingPlatform.BusinessLayer;
using System.Drawing;
using System.Reflection;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace Panels.Tests;

/// <summary>The link types manager, the themes editor and the futures rollover screen.</summary>
public class ManagerScreenTests
{
    /// <summary>Puts a host service (an Application.Instance member) in place of the headless one.</summary>
    internal static void SetHostService(string property, object service)
    {
        var host = Headless.InstallApplication();
        var children = (Dictionary<string, object>)typeof(Headless).GetField("children", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue((host as WorkspacesHost)?.Inner ?? host)!;
        lock (children)
            children["get_" + property] = service;
    }

    /// <summary>The host with open workspaces (the headless host answers arrays with null): everything else goes to it.</summary>
    public class WorkspacesHost : DispatchProxy
    {
        internal IApplication Inner;
        internal static IWorkspace[] Workspaces = Array.Empty<IWorkspace>();

        internal static void Install()
        {
            lock (Headless.Messages)
            {
                if (Headless.InstallApplication() is WorkspacesHost)
                    return;
                var host = Create<IApplication, WorkspacesHost>();
                ((WorkspacesHost)(object)host).Inner = Application.Instance;
                typeof(Application).GetProperty(nameof(Application.Instance), BindingFlags.Public | BindingFlags.Static)!.SetValue(null, host);
            }
        }

        protected override object Invoke(MethodInfo targetMethod, object[] args)
            => targetMethod.Name == "get_" + nameof(IApplication.Workspaces) ? Workspaces : targetMethod.Invoke(this.Inner, args);
    }

    /// <summary>A panel open on a symbol (Plugin's own rollover moves it to the new contract).</summary>
    private sealed class OpenPanel : Plugin
    {
        public override Symbol CurrentSymbol { get; set; }
    }

    public class TestWorkspace : Headless
    {
        internal IPlugin[] Plugins;

        protected override object Invoke(MethodInfo targetMethod, object[] args)
            => targetMethod.Name == "get_" + nameof(IWorkspace.Plugins) ? this.Plugins : base.Invoke(targetMethod, args);
    }

    [Fact]
    public void Link_types_manager_saves_an_added_type_in_an_unused_colour()
    {
        var linking = new TestLinking();
        linking.Colors.Add(new LinkingColor("Red", Color.Red));
        SetHostService(nameof(IApplication.Linking), linking);
        var panel = PanelTests.Open<LinkTypesManagerScreen.LinkTypesManagerScreen>("LinkTypesManagerScreen");

        Headless.Raise(panel.Window.Browser, "addtext");
        Headless.Raise(panel.Window.Browser, "savetext");

        var added = Assert.Single(linking.Added);
        Assert.NotEqual(Color.Red.ToArgb(), added.Color.ToArgb());
        Assert.Equal(added.Color.Name, added.Name);
    }

    [Fact]
    public void Futures_rollover_moves_an_open_panel_to_the_contract_that_trades_more()
    {
        var (front, next) = HistoryTestVendor.TwoFutures(frontVolume: 10, nextVolume: 50);
        var chart = new OpenPanel { CurrentSymbol = front };
        var workspace = DispatchProxy.Create<IWorkspace, TestWorkspace>();
        ((TestWorkspace)(object)workspace).Plugins = new IPlugin[] { chart };
        WorkspacesHost.Install();
        WorkspacesHost.Workspaces = new[] { workspace };
        var screen = PanelTests.Open<FuturesRolloverScreen.FuturesRolloverScreen>("FuturesRolloverScreen");

        // the connections menu's "All" item, as the context menu runs it when it is checked
        var view = typeof(FuturesRolloverScreen.FuturesRolloverScreen).GetField("view", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(screen)!;
        var all = (NativeMenuItem)view.GetType().GetField("allConnectionsItem", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(view)!;
        all.Checked = true;
        all.ExecuteAction();
        Headless.Raise(screen.Window.Browser, "rollovertext");

        Assert.Equal(next.Id, chart.CurrentSymbol?.Id);
    }

    [Fact]
    public void Themes_editor_deletes_the_selected_custom_theme_once_confirmed()
    {
        var mine = DispatchProxy.Create<ITheme, TestTheme>();
        ((TestTheme)(object)mine).Name = "Mine";
        var themes = DispatchProxy.Create<IThemesManager, TestThemes>();
        var host = (TestThemes)(object)themes;
        host.Themes = new[] { mine };
        host.Selected = mine;
        SetHostService(nameof(IApplication.Themes), themes);
        var panel = PanelTests.Open<ThemesManagerScreen.ThemesManagerScreen>("ThemesManagerScreen");

        Headless.Raise(panel.Window.Browser, "proceedtext");
        Headless.Raise(panel.Window.Browser, "deletetext");

        Assert.Same(mine, Assert.Single(host.Deleted));
    }

    public class TestThemes : Headless
    {
        internal ITheme[] Themes;
        internal ITheme Selected;
        internal readonly List<ITheme> Deleted = new();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            switch (targetMethod.Name)
            {
                case "get_" + nameof(IThemesManager.AvailableThemes): return this.Themes;
                case "get_" + nameof(IThemesManager.SelectedTheme): return this.Selected;
                case "set_" + nameof(IThemesManager.SelectedTheme): this.Selected = (ITheme)args[0]; return null;
                case nameof(IThemesManager.DeleteTheme): this.Deleted.Add((ITheme)args[0]); return null;
                default: return base.Invoke(targetMethod, args);
            }
        }
    }

    /// <summary>A user's own theme (its colours are headless).</summary>
    public class TestTheme : Headless
    {
        internal string Name;

        protected override object Invoke(MethodInfo targetMethod, object[] args) => targetMethod.Name switch
        {
            "get_" + nameof(ITheme.Name) => this.Name,
            "get_" + nameof(ITheme.Type) => ThemeType.Custom,
            "get_" + nameof(ITheme.Urls) => Array.Empty<string>(),
            nameof(ITheme.GetColorsContainer) => Create<IThemeColorsContainer>(),
            _ => base.Invoke(targetMethod, args),
        };
    }

    internal sealed class TestLinking : ILinkingManager
    {
        public readonly List<LinkingColor> Colors = new();
        public readonly List<(string Name, Color Color)> Added = new();
        public LinkingScope[] AllScopes => Array.Empty<LinkingScope>();
        public LinkingColor[] AllColors => this.Colors.ToArray();
        public event EventHandler<LinkingParametersEventArgs> StateChanged { add { } remove { } }
        public event EventHandler<LinkingEventArgs> ColorUpdated { add { } remove { } }
        public event EventHandler<LinkingEventArgs> ColorRemoved { add { } remove { } }
        public bool TryGetLinkingState(LinkingColor color, LinkingScope scope, out object value) { value = null; return false; }
        public void UpdateLinkingState(LinkingColor color, LinkingScope scope, object argument) { }
        public void AddLinkingColor(string name, Color color) => this.Added.Add((name, color));
        public void RemoveLinkingColor(string colorId) { }
        public void UpdateLinkingColor(string colorId, string name, Color color) { }
    }
}
