using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.PresentationLayer.Plugins;

namespace PresentationLayer.Tests;

/// <summary>A panel type of the test: two settings of its own besides the base plugin's.</summary>
public class DepthPlugin : Plugin
{
    public int Depth { get; set; } = 10;
    public string Caption { get; set; } = "Book";

    public DepthPlugin()
    {
        // no custom title: its setter retitles the window, and the test's plugin has none
        this.AllowCustomTitle = false;
    }

    public static PluginInfo GetInfo() => new()
    {
        Name = "depth-panel",
        Title = "Depth",
        Type = typeof(DepthPlugin),
        WindowParameters = new NativeWindowParameters { ShowInTaskbar = false },
    };

    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            settings.Add(new SettingItemInteger("Depth", this.Depth) { Minimum = 1, Maximum = 50 });
            settings.Add(new SettingItemString("Caption", this.Caption));
            return settings;
        }
        set
        {
            base.Settings = value;
            var holder = new SettingsHolder(value);
            if (holder.TryGetValue("Depth", out var depth))
                this.Depth = (int)depth.Value;
            if (holder.TryGetValue("Caption", out var caption))
                this.Caption = (string)caption.Value;
        }
    }
}

/// <summary>A panel type of the test with row alerts (as a table panel has).</summary>
public class AlertsPlugin : Plugin
{
    public AlertsPlugin()
    {
        this.AllowCustomTitle = false;
        this.TableAlertsData = [new AlertData { Name = "Spike" }];
    }

    public List<AlertData> Alerts => this.TableAlertsData;
}

public class PluginTests
{
    [Fact]
    public void PluginInfoCreatesThePluginAndItsSettingsRoundTrip()
    {
        PluginInfo info = DepthPlugin.GetInfo();
        var plugin = Assert.IsType<DepthPlugin>(info.CreatePlugin());
        Assert.Same(info, plugin.PluginInfo);

        plugin.Depth = 25;
        plugin.Caption = "Level 2";

        var path = Path.Combine(Path.GetTempPath(), $"pl-test-{Guid.NewGuid():N}.xml");
        try
        {
            Serializer.SerializeXML(path, plugin.Settings.Cast<IXElementSerialization>());

            var loaded = Serializer.DeserializeXML(path).Cast<SettingItem>().ToList();
            var copy = Assert.IsType<DepthPlugin>(info.CreatePlugin());
            Assert.NotEqual(plugin.ID, copy.ID);
            copy.Settings = loaded;

            Assert.Equal(25, copy.Depth);
            Assert.Equal("Level 2", copy.Caption);
            Assert.Equal(plugin.Settings.Select(s => (s.Name, s.Value)), copy.Settings.Select(s => (s.Name, s.Value)));
        }
        finally
        {
            File.Delete(path);
        }
    }

    // (The copy itself goes through the alert's XML under a hidden element name, a marker here, so only where the
    // buttons leave the alert is checked.)
    [Fact]
    public void TheCopyButtonOfAnAlertLeavesItInPlaceAndTheRemoveButtonMarksItForRemoval()
    {
        var plugin = new AlertsPlugin();
        IEnumerable<SettingItem> All(IEnumerable<SettingItem> items)
            => items.SelectMany(i => i.Value is IList<SettingItem> children ? All(children).Prepend(i) : [i]);
        var group = Assert.Single(All(plugin.Settings).OfType<SettingItemAlert>()).VisualGroup;
        var (copy, remove) = group.FirstActionInfo.IconType == IconType.Copy
            ? (group.FirstActionInfo, group.SecondActionInfo) : (group.SecondActionInfo, group.FirstActionInfo);
        Assert.Equal(IconType.Copy, copy.IconType);
        Assert.Equal(loc.Provider.PanelSettingsPluginRemoveAlertTooltip, remove.Tooltip);

        copy.Action(copy);
        Assert.False(plugin.Alerts[0].ToRemove);

        remove.Action(remove);
        Assert.True(plugin.Alerts[0].ToRemove);
    }
}
