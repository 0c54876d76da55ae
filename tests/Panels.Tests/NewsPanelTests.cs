using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

public class NewsPanelTests
{
    [Fact]
    public void News_panel_loads_a_connection_s_headlines_and_adds_a_live_one()
    {
        var vendor = TestMarket.Vendor;
        string id = "N" + Guid.NewGuid().ToString("N")[..6];
        lock (vendor.News)
            vendor.News.Add(new MessageNewsHeadline { Id = id, Title = "Rates held " + id, Category = "Macro", CreationDate = DateTime.UtcNow.AddMinutes(-10) });
        var panel = TablePanelHost.Open<NewsPanel.NewsPanel>("NewsPanel");
        var browser = (Headless)(object)panel.Window.Browser;

        // the load button reloads the range's headlines from each connected feed
        var load = browser.Handlers.Keys.First(k => k.Id.Contains("load", StringComparison.OrdinalIgnoreCase) && k.Event == "click");
        Headless.Raise(panel.Window.Browser, load.Id);
        Assert.True(SpinWait.SpinUntil(() => panel.Table.RowsArray.Any(r => (r.item.DataObject as NewsArticle)?.Id == id), 60000));
        var row = panel.Table.RowsArray.First(r => (r.item.DataObject as NewsArticle)?.Id == id);
        Assert.Equal("Rates held " + id, row.item.GetCellValue(4).value);

        // a headline the vendor pushes on the panel's subscription is added
        string live = id + "L";
        vendor.PushNews(new MessageNewsHeadline { Id = live, SubscribeId = vendor.NewsSubscribeId, Title = "Live " + live, CreationDate = DateTime.UtcNow });
        Assert.True(SpinWait.SpinUntil(() => panel.Table.RowsArray.Any(r => (r.item.DataObject as NewsArticle)?.Id == live), 60000));
    }
}
