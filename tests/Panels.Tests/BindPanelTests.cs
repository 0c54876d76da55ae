using System.Reflection;
using BindPanel;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace Panels.Tests;

/// <summary>A window (and its layout, controls…) that keeps what is set on it, so a test reads a child's Visible.</summary>
public class RecordingHost : TablePanelHost
{
    private readonly Dictionary<string, object> values = new();

    protected override object Invoke(MethodInfo targetMethod, object[] args)
    {
        string name = targetMethod.Name;
        if (name.StartsWith("set_") && args.Length == 1)
            lock (this.values)
                return this.values[name[4..]] = args[0];
        if (name.StartsWith("get_") && targetMethod.ReturnType.IsInterface)
            lock (this.values)
            {
                if (!this.values.TryGetValue(name[4..], out var child))
                    this.values[name[4..]] = child = typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!
                        .MakeGenericMethod(targetMethod.ReturnType, typeof(RecordingHost)).Invoke(null, null)!;
                return child;
            }
        if (name.StartsWith("get_") && args.Length == 0)
            lock (this.values)
                if (this.values.TryGetValue(name[4..], out var value))
                    return value;
        return base.Invoke(targetMethod, args);
    }
}

public class BindPanelTests
{
    private static Plugin Child(string name)
    {
        var plugin = (Plugin)PanelTests.FindPanels()[name].CreatePlugin();
        plugin.Window = DispatchProxy.Create<INativeWindow, RecordingHost>();
        plugin.Initialize();
        plugin.Populate();
        return plugin;
    }

    // The group panel binds two panels in tabs: the first is shown; pressing the other's tab shows that one instead.
    [Fact]
    public void Two_panels_in_tabs_and_a_tab_press_shows_the_other()
    {
        TablePanelHost.Open<TimeAndSalesPanel.TimeAndSalesPanel>("TimeAndSalesPanel").Dispose(); // the grid's fonts
        var first = Child("TimeAndSalesPanel");
        var second = Child("TimeAndSalesPanel");

        var group = Assert.IsType<GroupPanel>(PanelTests.FindPanels()["GroupPanel"].CreatePlugin());
        group.Window = DispatchProxy.Create<INativeWindow, RecordingHost>();
        group.Initialize();
        group.Populate(new PluginParameters { { "PARAMETER", new List<IPlugin> { first, second } } });

        Assert.Same(first, group.ActivePlugin);
        Assert.True(first.Window.Layout.Visible);
        Assert.False(second.Window.Layout.Visible);

        var tabs = (GroupPanelTabsRenderer)typeof(GroupPanel).GetField("toolBarRenderer", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(group)!;
        Assert.Equal(2, tabs.Items.Count);
        var secondTab = (ToolBarRendererGroupPanelItem)tabs.Items.Single(i => i.Tag == second);
        // the tab's mouse-down, as ToolBarRendererBaseItem.ProcessMouseDown raises it
        ((Action)typeof(ToolBarRendererBaseItem).GetField("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(secondTab)!)();

        Assert.Same(second, group.ActivePlugin);
        Assert.True(secondTab.Selected);
        Assert.False(first.Window.Layout.Visible);
        Assert.True(second.Window.Layout.Visible);
    }
}
