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
        var children = (Dictionary<string, object>)typeof(Headless).GetField("children", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(Headless.InstallApplication())!;
        lock (children)
            children["get_" + property] = service;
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
