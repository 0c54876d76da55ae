using System.Linq;
using System.Reflection;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace PlatformHost.Tests;

public class ThemePaletteTests
{
    // the group break line comes before the first entry of the next group, not after it
    [Fact]
    public void The_group_break_comes_before_the_new_groups_first_entry()
    {
        var groups = typeof(ThemeColor).GetFields().Select(f => f.GetCustomAttribute<ThemeColorDescriptionAttribute>()).Where(a => a != null).ToList();
        string GroupOf(string line) => groups.FirstOrDefault(a => line.Contains("}" + a.Name + "{"))?.Group;
        var lines = new ThemeColorsContainer().GetPaletteEntries().ToList();
        int brk = lines.FindIndex(l => GroupOf(l) == null);
        Assert.Equal(GroupOf(lines[0]), GroupOf(lines[brk - 1]));
        Assert.NotEqual(GroupOf(lines[0]), GroupOf(lines[brk + 1]));
    }
}
