using System;
using System.IO;
using System.Reflection;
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
}
