using System.Drawing;
using System.Reflection;
using NotificationCenterPlugin.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Settings.Condition;
using ConditionItem = TradingPlatform.BusinessLayer.Settings.Condition.ConditionItem;
using TradingPlatform.PresentationLayer.Plugins;
using HostApplication = TradingPlatform.PresentationLayer.Application;
using UpdatesManager = TradingPlatform.PresentationLayer.UpdatesManager;
using VersionManagerState = TradingPlatform.PresentationLayer.VersionManagerState;

namespace Panels.Tests;

/// <summary>The notification center: what the core raises (vendors' notices, trading requests and their
/// answers, trading signals) becomes its notices, sorted into the user's categories.</summary>
public class NotificationCenterTests
{
    /// <summary>A vendor's message, pushed as the vendor pushes it (through its connection to the core).</summary>
    internal static void Push(Vendor vendor, Message message)
        => typeof(Vendor).GetMethod("PushMessage", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(vendor, new object[] { message });

    /// <summary>Opens the center beside a 300x900 main window. Its Initialize asks 037's updater for updates: the updater
    /// is set as busy checking first, so no update server is called.</summary>
    internal static NotificationCenterPlugin.NotificationCenterPlugin OpenCenter()
    {
        var updater = HostApplication.Instance.UpdatesManager;
        typeof(UpdatesManager).GetField("appVersions", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(updater, new TradingPlatform.PresentationLayer.AppVersionsFileWrapper());
        typeof(UpdatesManager).GetProperty(nameof(UpdatesManager.State))!.SetValue(updater, VersionManagerState.CheckingForUpdates);
        return PanelTests.Open<NotificationCenterPlugin.NotificationCenterPlugin>("NotificationCenterPlugin", new PluginParameters("PARAMETER", new Rectangle(0, 0, 300, 900)));
    }

    internal static List<string> Shown(Plugin center, string part)
    {
        var updates = ((Headless)(object)center.Window.Browser).Updates;
        lock (updates)
            return updates.Where(u => u.Id.EndsWith(":" + part) && u.Action == HtmlAction.SetValue).Select(u => u.Value).ToList();
    }

    [Fact]
    public void A_vendors_notice_raised_by_the_core_is_listed_unread()
    {
        var center = OpenCenter();
        try
        {
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Margin call", Text = "Equity below 50%", DealTicketType = DealTicketType.Warning });

            Assert.Contains("Margin call", Shown(center, "title"));
            Assert.Contains("Equity below 50%", Shown(center, "description"));
            Assert.Contains("Default", Shown(center, "provider"));
            Assert.Equal(1, center.UnreadNotificationCount);
        }
        finally
        {
            center.Dispose();
        }
    }

    [Fact]
    public void A_placed_order_is_told_as_request_sent_then_accepted()
    {
        var center = OpenCenter();
        try
        {
            var symbol = TestMarket.AddSymbol("NTF", 1.1, 1.1002);
            var account = Core.Instance.Accounts.First(a => a.Id == PanelsTestVendor.ACCOUNT_ID);
            var result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, Quantity = 1, OrderTypeId = OrderType.Market, TimeInForce = TimeInForce.Day });

            Assert.Equal(TradingOperationResultStatus.Success, result.Status);
            Assert.Equal(new[] { "Place order request sent", "Place order request accepted" }, Shown(center, "title"));
            Assert.Contains($"Order id: {result.OrderId}", Shown(center, "description"));
        }
        finally
        {
            center.Dispose();
        }
    }

    [Fact]
    public void The_control_centres_notifications_button_shows_the_centres_unread_count()
    {
        var center = OpenCenter();
        lock (Headless.Screens)
            Headless.Screens.Add(center);
        try
        {
            var browser = Headless.Create<IHtmlBindable>();
            var button = new ControlCenter.ViewControllers.NotificationCenterButtonViewController(browser);
            button.Initialize();
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Margin call", Text = "-" });
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Order filled", Text = "-" });

            // the control center's timer tick
            button.AsyncUpdate();

            Assert.Contains(("notificationstext", HtmlAction.SetInnerHtml, "2"), ((Headless)(object)browser).Updates);
        }
        finally
        {
            lock (Headless.Screens)
                Headless.Screens.Remove(center);
            center.Dispose();
        }
    }

    [Fact]
    public void The_first_enabled_custom_category_whose_condition_holds_takes_the_notice()
    {
        NotificationCustomCategory Category(string name, int priority, string titlePart) => new()
        {
            Name = name,
            SortIndex = priority,
            Conditions = new ConditionData
            {
                ConditionGroups = { new ConditionSet { ConditionItems = { new ConditionItem { Operand1 = new OperandObjectProperty("Title", ConditionOperandBaseType.String), Operand2 = new OperandCustomString { Value = titlePart }, ConditionType = TableConditionType.Contains } } } }
            }
        };
        var manager = NotificationCenterPlugin.NotificationCenterPlugin.NotificationsManager;
        var categories = new[] { Category("Low", 5, "REJECTED"), Category("Off", 1, "rejected"), Category("High", 2, "order") };
        categories[1].Enable = false;
        foreach (var category in categories)
            manager.CustomCategories.Add(category);
        var center = OpenCenter();
        try
        {
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Order rejected", Text = "No margin" });
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Rejected", Text = "Session closed" });
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Filled", Text = "1 lot" });

            // "Off" matches first by priority but is disabled; "High" outranks "Low"; case is ignored; no match: default
            Assert.Equal(new[] { "High", "Low", "Default" }, Shown(center, "provider"));
        }
        finally
        {
            center.Dispose();
            foreach (var category in categories)
                manager.CustomCategories.Remove(category);
        }
    }

    [Fact]
    public void A_category_hidden_from_the_center_drops_its_notices()
    {
        var manager = NotificationCenterPlugin.NotificationCenterPlugin.NotificationsManager;
        var center = OpenCenter();
        try
        {
            manager.DefaultCategory.ShowInNotificationCenter = false;
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Hidden", Text = "-" });

            Assert.Empty(Shown(center, "title"));
            Assert.Equal(0, center.UnreadNotificationCount);
        }
        finally
        {
            manager.DefaultCategory.ShowInNotificationCenter = true;
            center.Dispose();
        }
    }

    private class Messenger : IMessenger
    {
        public readonly List<MessengerMessage> Sent = new();
        public string Name => KnownMessengers.Telegram;
        public void SendMessage(MessengerMessage message, CancellationToken token) => this.Sent.Add(message);
    }

    [Fact]
    public void A_notice_of_a_category_sent_to_telegram_goes_to_the_messenger_on_the_next_tick()
    {
        var manager = NotificationCenterPlugin.NotificationCenterPlugin.NotificationsManager;
        var messenger = new Messenger();
        Core.Instance.Messengers.Register(messenger);
        var center = OpenCenter();
        try
        {
            manager.DefaultCategory.SendToTelegram = true;
            Push(TestMarket.Vendor, new MessageDealTicket { Header = "Stop hit", Text = "EURUSD closed" });
            Assert.Empty(messenger.Sent);

            center.OnAsyncTimer();
            var sent = Assert.Single(messenger.Sent);
            Assert.Equal(("Stop hit", "EURUSD closed"), (sent.Title, sent.Text));
        }
        finally
        {
            manager.DefaultCategory.SendToTelegram = false;
            Core.Instance.Messengers.Unregister(KnownMessengers.Telegram);
            center.Dispose();
        }
    }

    [Fact]
    public void Saved_settings_bring_back_the_custom_categories_under_their_ids()
    {
        var manager = new NotificationsManager { MaxPopupsCount = 2, PopupsPosition = PopupPosition.TopLeft };
        var category = new NotificationCustomCategory { Name = "Fills", SortIndex = 3, SendToEmail = true };
        category.Conditions.ConditionGroups.Add(new ConditionSet { ConditionItems = { new ConditionItem { Operand1 = new OperandObjectProperty("Title", ConditionOperandBaseType.String), Operand2 = new OperandCustomString { Value = "filled" }, ConditionType = TableConditionType.Contains } } });
        manager.CustomCategories.Add(category);

        var restored = new NotificationsManager { Settings = manager.Settings };

        Assert.Equal((2, PopupPosition.TopLeft), (restored.MaxPopupsCount, restored.PopupsPosition));
        var copy = Assert.Single(restored.CustomCategories);
        Assert.Equal((category.Id, "Fills", 3, true), (copy.Id, copy.Name, copy.SortIndex, copy.SendToEmail));
        Assert.True(copy.IsCategoryForNotification(new DealTicket { Header = "Order filled" }));
        Assert.False(copy.IsCategoryForNotification(new DealTicket { Header = "Order cancelled" }));
    }

    [Fact]
    public void Popups_of_a_top_position_drop_the_bottom_alignment_and_of_a_bottom_position_take_it()
    {
        var popup = PanelTests.Open<NotificationCenterPlugin.NotificationPopupPlugin>("NotificationPopupPlugin", new PluginParameters());
        var manager = NotificationCenterPlugin.NotificationCenterPlugin.NotificationsManager;
        var position = manager.PopupsPosition;
        try
        {
            var updates = ((Headless)(object)popup.Window.Browser).Updates;
            foreach (var (where, action) in new[] { (PopupPosition.TopRight, HtmlAction.RemoveClass), (PopupPosition.BottomLeft, HtmlAction.AddClass) })
            {
                manager.PopupsPosition = where;
                typeof(NotificationCenterPlugin.NotificationPopupPlugin).GetMethod("UpdateBounds", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(popup, null);
                lock (updates)
                    Assert.Equal(action, updates.Last(u => u.Id == "dt_body" && u.Value == "bottom").Action);
            }
        }
        finally
        {
            manager.PopupsPosition = position;
            popup.Dispose();
        }
    }
}
