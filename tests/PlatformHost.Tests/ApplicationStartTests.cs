using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using AlvoTo.Modules.ServerStream.PacketSeparators;
using ConsoleStartup;
using VisualStudioExtension.TransportProtocol;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Application = TradingPlatform.PresentationLayer.Application;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PlatformHost.Tests;

public class ApplicationStartTests
{
    // Application.Initialize runs once per test run; on Linux it stops where the windows factory (032, WPF) is needed.
    private static readonly Lazy<Exception> Start = new(() =>
    {
        // The program ships its colour themes beside it (the repository has none): an empty "Default" theme stands in.
        Directory.CreateDirectory(FilesHelper.PathThemesFolder);
        Directory.CreateDirectory(Path.Combine(FilesHelper.PathDefaultsThemesFolder, "Default"));
        try
        {
            Application.Instance.Initialize();
            return null;
        }
        catch (Exception ex)
        {
            // From here the steps after the windows factory run on the headless harness in its place.
            var manager = Application.Instance.WindowsManager;
            manager.nativeWindowFactory = HeadlessWindows.Create<INativeWindowFactory>();
            typeof(WorkspacesManager).GetField("dispatcher", BindingFlags.NonPublic | BindingFlags.Instance)
                .SetValue(manager, manager.nativeWindowFactory.CreateNativeDispatcher());
            typeof(Application).GetProperty("ControlCenter", BindingFlags.NonPublic | BindingFlags.Instance)
                .SetValue(Application.Instance, HeadlessWindows.Create<IPlugin>());
            Application.Instance.TemplatesManager.Initialize();
            Application.Instance.IndicatorsTemplatesManager.Initialize();
            Application.Instance.LinkingManager.Initialize();
            Application.Instance.VsConnectionManager.Init();
            // InitializeHotkeys is left out: the hotkeys' XML element names are hidden strings (markers, not valid names),
            // so with them in no settings file could be written.
            Application.Instance.SettingsManager.Initialize();
            return ex;
        }
    });

    [Fact]
    public void The_start_runs_the_core_themes_alerts_and_plugins_then_stops_at_the_windows_factory()
    {
        var error = Start.Value;

        Assert.NotNull(Core.Instance.BrandingInformation);
        Assert.Same(Application.Instance, TradingPlatform.PresentationLayer.Plugins.Application.Instance);
        Assert.Equal("Default", TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.Name);
        Assert.NotNull(Application.Instance.Plugins);
        Assert.NotNull(error);
        Assert.Contains("not supported for the current platform", error.Message);
        Assert.Contains(nameof(WorkspacesManager.Initialize), error.StackTrace);
    }

    [Fact]
    public void Settings_saved_by_the_settings_manager_load_back()
    {
        _ = Start.Value;
        var settings = Application.Instance.SettingsManager;
        Core.Instance.TradingProtection.Enabled = true;
        settings.ApplicationLockTimeoutMin = 7;
        settings.SaveSettings();
        Assert.True(File.Exists(FilesHelper.PathSettingsFile));

        Core.Instance.TradingProtection.Enabled = false;
        settings.ApplicationLockTimeoutMin = 3;
        settings.LoadSettings();

        Assert.True(Core.Instance.TradingProtection.Enabled);
        Assert.Equal(7, settings.ApplicationLockTimeoutMin);
        Assert.False(settings.FirstTimeApplicationStarted);
    }

    [Fact]
    public void A_saved_workspace_is_loaded_back_from_the_workspaces_folder()
    {
        _ = Start.Value;
        var manager = Application.Instance.WindowsManager;
        foreach (var file in Directory.GetFiles(FilesHelper.PathWorkspacesFolder))
            File.Delete(file);

        Application.Instance.AddWorkspace("Trading");
        var saved = manager.ActiveWorkspace;
        saved.Locked = true;
        saved.Save();
        Assert.True(File.Exists(Path.Combine(FilesHelper.PathWorkspacesFolder, "Trading.wrk2")));

        manager.Workspaces.Clear();
        Application.Instance.LoadWorkspaces();

        var loaded = Assert.Single(manager.Workspaces);
        Assert.Equal("Trading", loaded.Name);
        Assert.True(loaded.Locked);
        Assert.Same(loaded, manager.ActiveWorkspace);
    }
    /// <summary>A strategy's backtest panel in the active workspace: its shared properties.</summary>
    public class StrategyPanel : DispatchProxy
    {
        public readonly Dictionary<string, object> Shared = new();

        protected override object Invoke(MethodInfo targetMethod, object[] args) => targetMethod.Name switch
        {
            "get_Name" => BacktestNames.PanelStrategyKey,
            "get_Window" => HeadlessWindows.Create<INativeWindow>(),
            nameof(IPlugin.GetSharedPropertyValue) => this.Shared.GetValueOrDefault((string)args[0]),
            nameof(IPlugin.SetSharedPropertyValue) => this.Shared[(string)args[0]] = args[1],
            _ => targetMethod.ReturnType.IsValueType && targetMethod.ReturnType != typeof(void) ? Activator.CreateInstance(targetMethod.ReturnType) : null
        };
    }

    // The settings' "Enable Visual Studio integration" switches on the VS link (037's VSExtensionConnector) at its port,
    // as the settings manager applies them: the extension connects to it and asks to debug a strategy whose panel is open, and the panel gets the
    // address of the extension's debugging console.
    [Fact]
    public void The_enabled_Visual_Studio_link_listens_on_its_port_and_hands_a_debugged_strategy_its_console()
    {
        _ = Start.Value;
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        Application.Instance.AddWorkspace("VS link");
        var panel = DispatchProxy.Create<IPlugin, StrategyPanel>();
        var shared = ((StrategyPanel)(object)panel).Shared;
        var strategy = new StrategyInfo(typeof(ApplicationStartTests), "debugged");
        shared[BacktestNames.ProgramElementKey] = strategy;
        Application.Instance.ActiveWorkspace.AddPlugin(panel);

        var link = Application.Instance.VsConnectionManager;
        link.PortNumber = port;
        link.Enable = true;
        try
        {
            // the link listens on this machine's address
            var address = Dns.GetHostEntry(Dns.GetHostName()).AddressList.Last();
            using var client = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            var deadline = DateTime.UtcNow.AddSeconds(60);
            while (!client.Connected)
            {
                try { client.Connect(address, port); }
                catch (SocketException) when (DateTime.UtcNow < deadline) { Thread.Sleep(100); }
            }
            using var message = new MemoryStream();
            ProtoBuf.Serializer.Serialize<VSCustomMessageBase>(message, new MessageVSStartDebugStrategy
            { StrategyKey = strategy.Key.ToString(), ConsoleIpAddress = "localhost", ConsolePort = 5123 });
            client.Send(ProtobufPacketSeparator.AddDataLengthToHeader(message.ToArray()));

            while (!shared.ContainsKey(ConsoleStartupArgs.OptionsArg) && DateTime.UtcNow < deadline)
                Thread.Sleep(50);
            var options = Assert.IsType<ConsoleStartupOptions>(shared.GetValueOrDefault(ConsoleStartupArgs.OptionsArg));
            Assert.Equal(("localhost", 5123), (options.SocketAddress, options.SocketPort));
        }
        finally
        {
            link.Enable = false;
        }
    }
}
