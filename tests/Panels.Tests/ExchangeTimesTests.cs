using System.Collections;
using System.Reflection;

namespace Panels.Tests;

public class ExchangeTimesTests
{
    private static object Get(object target, string name)
        => (target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(target))
           ?? target.GetType().GetProperty(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(target)!;

    [Fact]
    public void Exchange_times_shows_New_York_open_only_inside_its_session()
    {
        var panel = PanelTests.Open<ExchangeTimesPanel.ExchangeTimesPanel>("ExchangeTimesPanel");
        var manager = Get(Get(panel, "plugin"), "ExchangeManager");
        var nyse = ((IEnumerable)Get(manager, "AvailableExchanges")).Cast<object>()
            .Single(e => (string)Get(Get(e, "Info"), "Name") == "New York Stock Exchange");
        nyse.GetType().GetProperty("IsChecked")!.SetValue(nyse, true);

        panel.OnAsyncTimer();

        var newYork = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("America/New_York")).TimeOfDay;
        bool open = newYork > new TimeSpan(9, 30, 0) && newYork < new TimeSpan(16, 0, 0);
        Assert.Equal(open ? "Open" : "Closed", Get(nyse, "Status").ToString());
    }
}
