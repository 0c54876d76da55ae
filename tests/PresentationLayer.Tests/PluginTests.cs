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
}
