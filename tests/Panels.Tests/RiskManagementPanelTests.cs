using System.Reflection;
using RiskManagementPanel;
using RiskManagementPanel.RiskRuleSettingsScreen;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.RiskManagement;
using TradingPlatform.BusinessLayer.RiskManagement.Rules;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace Panels.Tests;

/// <summary>A broker for the risk tests: one account, orders kept as working orders, fills pushed by the test.</summary>
public class RiskTestVendor : Vendor
{
    public const string VENDOR_NAME = "Risk test vendor";
    /// <summary>One account per test: the plans a test assigns (some stay locked) touch no other test.</summary>
    public static readonly string[] AccountIds = { "RISK-LIST", "RISK-QTY", "RISK-LOSS", "RISK-DELETE", "RISK-WORKING", "RISK-SAVED" };

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => AccountIds.Select(id => new MessageAccount { AccountId = id, AccountName = id, Balance = 10000 }).ToList();

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day) };

    public void AddSymbol(string id)
    {
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 1000 });
        this.PushMessage(new Quote(id, 100, 1, 100.02, 1, DateTime.UtcNow));
    }

    public void PushTrade(string symbolId, string accountId, double netPnl)
        => this.PushMessage(new MessageTrade { TradeId = Guid.NewGuid().ToString("N"), SymbolId = symbolId, AccountId = accountId, Side = Side.Sell, Quantity = 1, Price = 100, DateTime = DateTime.UtcNow, NetPnl = new PnLItem { Value = netPnl } });

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        string id = "R" + Guid.NewGuid().ToString("N")[..6];
        this.PushMessage(new MessageOpenOrder(parameters.SymbolId)
        {
            OrderId = id, AccountId = parameters.AccountId, OrderTypeId = parameters.OrderTypeId, Side = parameters.Side,
            TotalQuantity = parameters.Quantity, TimeInForce = parameters.TimeInForce, Status = OrderStatus.Opened, LastUpdateTime = DateTime.UtcNow
        });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, id);
    }
}

public class RiskManagementPanelTests
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        _ = TestMarket.Connection; // the core initialised once
        var info = new ConnectionInfo { Name = "Risk tests", VendorName = RiskTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    private static RiskManager Risk => Core.Instance.RiskManager;
    private static Account AccountOf(string id) => connection.Value.BusinessObjects.GetAccount(id);
    private static RiskTestVendor Vendor => (RiskTestVendor)connection.Value.Vendor;

    private static Symbol NewSymbol()
    {
        string id = "RSK" + Guid.NewGuid().ToString("N")[..6];
        Vendor.AddSymbol(id);
        return connection.Value.BusinessObjects.GetSymbol(id);
    }

    /// <summary>A plan of the default rules, one of them switched on and set, assigned to the account.</summary>
    private static (RiskRulesPlan Plan, RiskRulesAssignment Assignment) Assign<T>(string accountId, Action<T> set, bool blockSettings = false, RiskRuleType? type = null) where T : RiskRule
    {
        var plan = RiskRulesPlan.CreateDefault();
        plan.Name = "Plan " + Guid.NewGuid().ToString("N")[..6];
        plan.BlockSettigs = blockSettings;
        var rule = plan.Rules.OfType<T>().First(r => type == null || r.Type == type);
        rule.IsActive = true;
        set(rule);
        Assert.True(Risk.TryAddRiskRulesPlan(plan));
        var assignment = new RiskRulesAssignment(plan.Id, connection.Value.Id, null, null, accountId);
        Assert.True(Risk.TryAddRiskRulesAssignment(assignment));
        return (plan, assignment);
    }

    private static TradingOperationResult Buy(Symbol symbol, string accountId, double quantity) => Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
    {
        Symbol = symbol, Account = AccountOf(accountId), Side = Side.Buy, Quantity = quantity, OrderTypeId = OrderType.Market, TimeInForce = TimeInForce.Day,
    });

    private static RiskManagementPanel.RiskManagementPanel OpenPanel()
        => TablePanelHost.Open<RiskManagementPanel.RiskManagementPanel>("RiskManagementPanel");

    private static TableItem RowOf(RiskManagementPanel.RiskManagementPanel panel, string planId)
    {
        var table = (Table)typeof(TablePlugin).GetField("table", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(panel)!;
        return table.GetRows<RiskManagementTableItem>(i => i.DataObject is RiskRulesAssignment a && a.ContainerId == planId).Single().item;
    }

    private static void Call(object target, string method, params object[] args)
        => target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic)!.Invoke(target, args);

    private static string Key(Plugin screen, string prefix, string suffix)
        => ((Headless)(object)screen.Window.Browser).Handlers.Keys.First(k => k.Id.StartsWith(prefix) && k.Id.EndsWith(suffix)).Id;

    [Fact]
    public void The_panel_lists_an_accounts_assignment_with_its_plan_and_its_checkbox_switches_it_off()
    {
        const string account = "RISK-LIST";
        var (plan, _) = Assign<SingleOrderQuantityLimiterRiskRule>(account, r => r.MaxQuantity = 5);
        var symbol = NewSymbol();
        Assert.Equal(TradingOperationResultStatus.Failure, Buy(symbol, account, 10).Status);

        var panel = OpenPanel();
        var row = RowOf(panel, plan.Id);
        Assert.Equal("Risk tests", row.GetCellValue(RiskManagementTableItem.CONNECTION_COLUMN_INDEX).formatted);
        Assert.Equal(account, row.GetCellValue(RiskManagementTableItem.ACCOUNT_COLUMN_INDEX).formatted);
        Assert.Equal(plan.Name, row.GetCellValue(RiskManagementTableItem.NAME_COLUMN_INDEX).formatted);
        Assert.Equal(true, row.GetCellValue(RiskManagementTableItem.ACTIVE_COLUMN_INDEX).value);

        // the row's "Active" checkbox, as the table reports its edit
        Call(panel, "Table_AfterEditItem", null, row, RiskManagementTableItem.ACTIVE_COLUMN_INDEX, false, 0);
        Assert.False(Risk.RiskRulesAssignments.Single(a => a.ContainerId == plan.Id).IsActive);
        Assert.Equal(false, RowOf(panel, plan.Id).GetCellValue(RiskManagementTableItem.ACTIVE_COLUMN_INDEX).value);
        Assert.Equal(TradingOperationResultStatus.Success, Buy(symbol, account, 10).Status);
        panel.Dispose();
    }

    [Fact]
    public void A_max_order_quantity_set_in_the_settings_screen_refuses_a_larger_order_through_the_core()
    {
        const string account = "RISK-QTY";
        var plan = RiskRulesPlan.CreateDefault();
        var screen = PanelTests.Open<RiskRuleContaineTemplateSettingsScreen>("RiskRuleContaineTemplateSettingsScreen",
            new PluginParameters().Add("TITLE", "Risk template new").Add("PARAMETER", plan));
        var browser = screen.Window.Browser;
        string name = "Max quantity " + Guid.NewGuid().ToString("N")[..6];
        Headless.Raise(browser, "riskPlanTemplateName-value", "{BrowserEvents.Change}", name);
        Headless.Raise(browser, Key(screen, "OrdersQuantityLimit_", ":active-value"), "change", true);
        // the quantity field takes the value (typed text doesn't parse here: 007's numeric field filters it with hidden-string markers)
        var view = typeof(RiskRuleContaineTemplateSettingsScreen).GetField("view", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(screen)!;
        var controllers = (System.Collections.IDictionary)view.GetType().GetProperty("RulesControllers", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(view)!;
        var controller = controllers[RiskRuleType.OrderQuantityLimiter]!;
        var quantity = (TradingPlatform.PresentationLayer.Plugins.ViewControllers.NumericViewController)controller.GetType()
            .GetField("quantityViewController", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(controller)!;
        quantity.Value = 2;
        Headless.Raise(browser, "savetext");
        var saved = Risk.RiskRulesPlans.Single(p => p.Name == name);
        Assert.Equal(2, saved.Rules.OfType<SingleOrderQuantityLimiterRiskRule>().First().MaxQuantity);

        // the assignment screen's callback adds it through the panel
        var panel = OpenPanel();
        Call(panel, "AddAssignment", new RiskRulesAssignment(saved.Id, connection.Value.Id, null, null, account));
        var symbol = NewSymbol();
        var refused = Buy(symbol, account, 3);
        Assert.Equal(TradingOperationResultStatus.Failure, refused.Status);
        Assert.Contains("exceeds the limit 2", refused.Message);
        Assert.Equal(TradingOperationResultStatus.Success, Buy(symbol, account, 2).Status);
        panel.Dispose();
    }

    [Fact]
    public void A_reached_daily_loss_refuses_orders_and_locks_the_plan_so_the_panel_cannot_remove_it()
    {
        const string account = "RISK-LOSS";
        var (plan, assignment) = Assign<DayLossRiskRule>(account, r => r.Value = -100, blockSettings: true);
        var symbol = NewSymbol();
        Vendor.PushTrade(symbol.Id, account, -60);
        Assert.Equal(TradingOperationResultStatus.Success, Buy(symbol, account, 1).Status);
        Vendor.PushTrade(symbol.Id, account, -50);

        var refused = Buy(symbol, account, 1);
        Assert.Equal(TradingOperationResultStatus.Failure, refused.Status);
        Assert.Contains("Daily loss limit", refused.Message);
        Assert.True(plan.IsBlocked);

        // the row's delete button: the panel refuses, and so does the core (a loosened copy of the plan is not taken)
        var panel = OpenPanel();
        Call(panel, "Table_AfterButtonItem", RowOf(panel, plan.Id), RiskManagementTableItem.DELETE_COLUMN_INDEX);
        Assert.Contains(Risk.RiskRulesAssignments, a => a.UniqueId == assignment.UniqueId);
        Assert.False(Risk.TryRemoveRiskRulesAssignment(assignment.UniqueId));
        var loosened = (RiskRulesPlan)plan.Clone();
        loosened.Rules.OfType<DayLossRiskRule>().Single().IsActive = false;
        Assert.False(Risk.TryEditRiskRulesPlan(plan.Id, loosened));
        Assert.Equal(TradingOperationResultStatus.Failure, Buy(symbol, account, 1).Status);
        panel.Dispose();
    }

    [Fact]
    public void The_settings_screen_does_not_delete_a_plan_that_an_assignment_uses()
    {
        var (plan, _) = Assign<SingleOrderQuantityLimiterRiskRule>("RISK-DELETE", r => r.MaxQuantity = 1);
        var screen = PanelTests.Open<RiskRuleContaineTemplateSettingsScreen>("RiskRuleContaineTemplateSettingsScreen",
            new PluginParameters().Add("TITLE", "Risk template edit").Add("PARAMETER", (RiskRulesPlan)plan.Clone()).Add("PARAMETER2", false));
        Headless.Raise(screen.Window.Browser, "deletetext");
        Assert.Contains(Headless.Messages, m => m.StartsWith("Current template is already used in assignment"));
        Assert.Contains(Risk.RiskRulesPlans, p => p.Id == plan.Id);
    }

    [Fact]
    public void The_settings_screen_refuses_renaming_a_plan_to_another_plans_name()
    {
        var (taken, own) = (RiskRulesPlan.CreateDefault(), RiskRulesPlan.CreateDefault());
        taken.Name = "Taken " + Guid.NewGuid().ToString("N")[..6];
        own.Name = "Own " + Guid.NewGuid().ToString("N")[..6];
        Assert.True(Risk.TryAddRiskRulesPlan(taken) && Risk.TryAddRiskRulesPlan(own));
        var screen = PanelTests.Open<RiskRuleContaineTemplateSettingsScreen>("RiskRuleContaineTemplateSettingsScreen",
            new PluginParameters().Add("TITLE", "Risk template edit").Add("PARAMETER", (RiskRulesPlan)own.Clone()).Add("PARAMETER2", false));
        Headless.Raise(screen.Window.Browser, "riskPlanTemplateName-value", "{BrowserEvents.Change}", taken.Name);
        Headless.Raise(screen.Window.Browser, "savetext");
        // mended: an edited plan skipped the uniqueness check, so the clash went unreported
        lock (Headless.Messages)
            Assert.Contains("Plan name not unique", Headless.Messages);
    }

    [Fact]
    public void The_symbols_working_quantity_limit_counts_the_accounts_working_orders()
    {
        const string account = "RISK-WORKING";
        Assign<SingleOrderQuantityLimiterRiskRule>(account, r => r.MaxQuantity = 3, type: RiskRuleType.SymbolOrderQuantityLimiter);
        var symbol = NewSymbol();
        Assert.Equal(TradingOperationResultStatus.Success, Buy(symbol, account, 2).Status);
        Assert.Equal(TradingOperationResultStatus.Failure, Buy(symbol, account, 2).Status);
        Assert.Equal(TradingOperationResultStatus.Success, Buy(NewSymbol(), account, 2).Status);
    }

    [Fact]
    public void A_locked_plan_comes_back_locked_from_the_hosts_saved_settings()
    {
        const string account = "RISK-SAVED";
        var (plan, assignment) = Assign<DayLossRiskRule>(account, r => r.Value = -100, blockSettings: true);
        var symbol = NewSymbol();
        Vendor.PushTrade(symbol.Id, account, -120);
        Assert.Equal(TradingOperationResultStatus.Failure, Buy(symbol, account, 1).Status);

        // 037's settings manager saves the settings as XML and sets them back at the next start
        var saved = Risk.Settings.Select(i => i.ToXElement()).ToList();
        Risk.Settings = saved.Select(x =>
        {
            var item = (SettingItem)SettingItem.DesserrializationFabric(x);
            item.FromXElement(x, null);
            return item;
        }).ToList();
        Assert.True(Risk.TryGetRiskRulesPlan(plan.Id, out var loaded));
        Assert.NotSame(plan, loaded);
        Assert.True(loaded.IsBlocked);
        Assert.Equal(-100, loaded.Rules.OfType<DayLossRiskRule>().Single(r => r.IsActive).Value);
        Assert.Contains(Risk.RiskRulesAssignments, a => a.UniqueId == assignment.UniqueId && a.AccountId == account);
        Assert.False(Risk.TryRemoveRiskRulesAssignment(assignment.UniqueId));
        Assert.Equal(TradingOperationResultStatus.Failure, Buy(symbol, account, 1).Status);
    }

    [Fact]
    public void A_trading_time_window_across_midnight_allows_the_night_and_refuses_the_day()
    {
        var rule = new TradingTimeRiskRule { FromUTCTime = new TimeSpan(22, 0, 0), ToUTCTime = new TimeSpan(2, 0, 0) };
        RiskCheckContext At(int hour) => new() { Request = new PlaceOrderRequestParameters { Quantity = 1 }, UtcNow = new DateTime(2026, 1, 5, hour, 0, 0, DateTimeKind.Utc) };
        Assert.Null(rule.Check(At(23)));
        Assert.Null(rule.Check(At(1)));
        Assert.NotNull(rule.Check(At(12)));
    }
}
