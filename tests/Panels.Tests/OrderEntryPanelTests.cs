using System.Reflection;
using OrderEntryPanel;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>A broker for the order entry: market and limit orders; it refuses an order whose value (quantity × lot ×
/// price) exceeds the account's balance, and keeps the others as working orders.</summary>
public class OrderEntryTestVendor : Vendor
{
    public const string VENDOR_NAME = "Order entry test vendor";
    public const double BALANCE = 100000;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = "OE-ACCOUNT", AccountName = "OE-ACCOUNT", Balance = BALANCE } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day), new LimitOrderType(TimeInForce.Day, TimeInForce.GTC) };

    public void AddSymbol(string id, double bid, double ask)
    {
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.0001, LotSize = 100000, LotStep = 0.01, MinLot = 0.01, MaxLot = 100, HistoryType = HistoryType.BidAsk });
        this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        double price = double.IsNaN(parameters.Price) ? parameters.Symbol.Ask : parameters.Price;
        if (parameters.Quantity * parameters.Symbol.LotSize * price > BALANCE)
            return TradingOperationResult.CreateError(parameters.RequestId, "Not enough money for this order");

        string id = "OE" + Guid.NewGuid().ToString("N")[..6];
        this.PushMessage(new MessageOpenOrder(parameters.SymbolId)
        {
            OrderId = id, AccountId = parameters.AccountId, OrderTypeId = parameters.OrderTypeId, Side = parameters.Side, Price = parameters.Price,
            TotalQuantity = parameters.Quantity, TimeInForce = parameters.TimeInForce, Status = OrderStatus.Opened, LastUpdateTime = DateTime.UtcNow
        });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, id);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        this.PushMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }
}

public class OrderEntryPanelTests
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        _ = TestMarket.Connection; // the core initialised once
        var info = new ConnectionInfo { Name = "Order entry tests", VendorName = OrderEntryTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    private static Symbol NewSymbol()
    {
        string id = "EURUSD" + Guid.NewGuid().ToString("N")[..6];
        ((OrderEntryTestVendor)connection.Value.Vendor).AddSymbol(id, 1.1000, 1.1002);
        return connection.Value.BusinessObjects.GetSymbol(id);
    }

    /// <summary>The order entry as the host opens it, on the symbol and account chosen in it, with its view model.</summary>
    private static (SingleOrderEntryPanel Panel, SingleOrderEntryViewModel Model) OpenOrderEntry(Symbol symbol)
    {
        var panel = PanelTests.Open<SingleOrderEntryPanel>("SingleOrderEntryPanel");
        panel.PluginState = PluginState.Populated; // as the host's workspace sets it once the panel is shown
        panel.CurrentSymbol = symbol;
        panel.CurrentAccount = connection.Value.BusinessObjects.Accounts.Single();
        panel.OnAsyncTimer(); // the panel's timer: the form takes the market prices once the symbol has them
        var model = (SingleOrderEntryViewModel)typeof(OrderEntry<SingleOrderEntryViewModel, SingleOrderEntryView>)
            .GetField("ViewModel", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(panel)!;
        return (panel, model);
    }

    /// <summary>Picks the order type and fills the form's side, price and quantity as the user does in the panel.</summary>
    private static void Fill(SingleOrderEntryViewModel model, string orderType, Side side, double price, double quantity)
    {
        model.OrderType = model.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Id == orderType);
        model.AdditionalParameters.GetItemByName("Side").Value = side;
        if (model.AdditionalParameters.GetItemByName("Price") is { } priceItem)
            priceItem.Value = price;
        model.AdditionalParameters.GetItemByName("Quantity").Value = quantity;
    }

    [Fact]
    public void A_trailing_bracket_shows_its_editor_once_a_selection_that_allows_no_trailing_switches_trailing_off()
    {
        var bracket = new OrderEntryPanel.ViewControllers.Brackets.Single.BracketViewController.BracketViewController(
            Headless.Create<IHtmlBindable>(), "tp", new OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors.TakeProfitBehavior()) { IsTrailing = true };

        bracket.Account = connection.Value.BusinessObjects.Accounts.Single();
        bracket.Symbol = NewSymbol();

        Assert.False(bracket.IsTrailing);
        Assert.True(bracket.Visible);
    }

    private static void Click(Plugin panel, string id)
    {
        panel.OnAsyncTimer(); // the trading state (the place button's enability) follows the timer
        Headless.Raise(panel.Window.Browser, id);
    }

    private static T WaitFor<T>(Func<T> find) where T : class
    {
        for (int i = 0; i < 1200; i++)
        {
            if (find() is { } found)
                return found;
            Thread.Sleep(50);
        }
        return null;
    }

    [Fact]
    public void The_order_entry_places_a_sell_limit_order_through_the_core()
    {
        var symbol = NewSymbol();
        var (panel, model) = OpenOrderEntry(symbol);

        // the form's quantity is in units here (the host doesn't show lots): 50 000 units are 0.5 lots
        Fill(model, OrderType.Limit, Side.Sell, 1.1050, 50000);
        Click(panel, "place_ordertext");

        var order = WaitFor(() => Core.Instance.Orders.FirstOrDefault(o => o.Symbol == symbol));
        Assert.NotNull(order);
        Assert.Equal(Side.Sell, order.Side);
        Assert.Equal(OrderType.Limit, order.OrderTypeId);
        Assert.Equal(1.1050, order.Price);
        Assert.Equal(0.5, order.TotalQuantity);
        Assert.Equal("OE-ACCOUNT", order.Account.Id);
        panel.Dispose();
    }

    [Fact]
    public void The_embedded_order_entrys_market_button_buys_at_market()
    {
        var symbol = NewSymbol();
        var panel = PanelTests.Open<EmbeddedOrderEntryPanel>("EmbeddedOrderEntry");
        panel.PluginState = PluginState.Populated;
        panel.CurrentSymbol = symbol;
        panel.CurrentAccount = connection.Value.BusinessObjects.Accounts.Single();
        panel.OnAsyncTimer();
        var model = (EmbeddedOrderEntryViewModel)typeof(OrderEntry<EmbeddedOrderEntryViewModel, EmbeddedOrderEntryView>)
            .GetField("ViewModel", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(panel)!;
        model.AdditionalParameters.GetItemByName("Quantity").Value = 20000d;

        Click(panel, "buy_mkttext");

        var order = WaitFor(() => Core.Instance.Orders.FirstOrDefault(o => o.Symbol == symbol));
        Assert.NotNull(order);
        Assert.Equal(Side.Buy, order.Side);
        Assert.Equal(OrderType.Market, order.OrderTypeId);
        Assert.Equal(0.2, order.TotalQuantity);
        panel.Dispose();
    }

    [Fact]
    public void The_embedded_order_entrys_cancel_near_sell_button_cancels_the_sell_order()
    {
        var symbol = NewSymbol();
        var account = connection.Value.BusinessObjects.Accounts.Single();
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 1.1050, Quantity = 0.1, TimeInForce = TimeInForce.Day });
        var panel = PanelTests.Open<EmbeddedOrderEntryPanel>("EmbeddedOrderEntry");
        panel.PluginState = PluginState.Populated;
        panel.CurrentSymbol = symbol;
        panel.CurrentAccount = account;
        Assert.NotNull(Core.Instance.GetOrderById(placed.OrderId));

        Click(panel, "cancel_near_selltext");

        Assert.True(SpinWait.SpinUntil(() => Core.Instance.GetOrderById(placed.OrderId) == null, 60000));
        panel.Dispose();
    }

    [Fact]
    public void Renaming_a_template_to_a_name_in_use_loses_neither_template()
    {
        var cache = new OrderEntryPanel.Business.OrderEntryTemplateCache();
        cache.AddTemplate(new OrderEntryPanel.Models.OrderEntryTemplate { Name = "Scalp" });
        cache.AddTemplate(new OrderEntryPanel.Models.OrderEntryTemplate { Name = "Swing" });

        Assert.False(cache.RenameTemplate("Scalp", "Swing"));
        Assert.Equal(new[] { "Scalp", "Swing" }, cache.Cache.Keys.Order());
    }

    [Fact]
    public void A_refused_order_shows_the_brokers_refusal()
    {
        var symbol = NewSymbol();
        var (panel, model) = OpenOrderEntry(symbol);

        Fill(model, OrderType.Market, Side.Buy, double.NaN, 500000); // 5 lots ≈ 550 000, over the balance
        Click(panel, "place_ordertext");

        Assert.NotNull(WaitFor(() => Snapshot().FirstOrDefault(e => e.Contains("Not enough money"))));
        Assert.DoesNotContain(Core.Instance.Orders, o => o.Symbol == symbol);
        panel.Dispose();
    }

    [Fact]
    public void A_limit_order_without_a_price_is_not_sent()
    {
        var symbol = NewSymbol();
        var (panel, model) = OpenOrderEntry(symbol);

        Fill(model, OrderType.Limit, Side.Buy, double.NaN, 10000);
        Click(panel, "place_ordertext");

        Assert.Contains("Price is not set", Snapshot());
        Thread.Sleep(200);
        Assert.DoesNotContain(Core.Instance.Orders, o => o.Symbol == symbol);
        panel.Dispose();
    }

    [Fact]
    public void A_zero_quantity_is_not_sent()
    {
        var symbol = NewSymbol();
        var (panel, model) = OpenOrderEntry(symbol);

        Fill(model, OrderType.Market, Side.Buy, double.NaN, 0);
        Click(panel, "place_ordertext");

        Assert.Contains("Quantity must be greater than zero", Snapshot());
        Thread.Sleep(200);
        Assert.DoesNotContain(Core.Instance.Orders, o => o.Symbol == symbol);
        panel.Dispose();
    }

    /// <summary>The messages the panels have shown (the host answers each; errors come as message boxes).</summary>
    private static List<string> Snapshot()
    {
        lock (Headless.Messages)
            return Headless.Messages.ToList();
    }
}
