using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Modules;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private LocalOrdersManager localOrders;
    private OrderPlacingStrategiesManager orderPlacingStrategies;
    private RulesManager rulesManager;
    private AdvancedTradingOperations advancedTradingOperations;

    /// <summary>A state of one of the user's orders was added to a connection's order history.</summary>
    public event Action<OrderHistory> OrdersHistoryAdded;

    /// <summary>The orders kept on the client (strategies' pending entries and brackets).</summary>
    public LocalOrdersManager LocalOrders => this.localOrders ??= new LocalOrdersManager();

    /// <summary>The registry of the order-placing strategies.</summary>
    public OrderPlacingStrategiesManager OrderPlacingStrategies => this.orderPlacingStrategies ??= new OrderPlacingStrategiesManager();

    /// <summary>The trading rules the connections' vendors set.</summary>
    public RulesManager RulesManager => this.rulesManager ??= new RulesManager();

    /// <summary>Trading operations made of several requests (bracket adjustments).</summary>
    public AdvancedTradingOperations AdvancedTradingOperations => this.advancedTradingOperations ??= new AdvancedTradingOperations();

    /// <summary>Places several orders, one after another; returns each one's result.</summary>
    public IList<TradingOperationResult> PlaceOrders(IList<PlaceOrderRequestParameters> requests)
        => (requests ?? new List<PlaceOrderRequestParameters>()).Select(this.PlaceOrder).ToList();

    /// <summary>Sends a vendor-specific request through the connection of that id.</summary>
    public void SendCustomRequest(string connectionId, RequestParameters parameters)
        => this.Connections.All.FirstOrDefault(c => c.Id == connectionId)?.SendCustomRequest(parameters);

    /// <summary>Shows the user a notice (kept in the application's log).</summary>
    public void PushDealTicket(string header, string text, DealTicketType type)
        => this.PushDealTicket(new DealTicket { Header = header, Description = text, Type = type });

    /// <summary>Raises an alert for the user (kept in the application's log).</summary>
    public void Alert(string message)
        => this.Loggers.Log("Alert: " + message, LoggingLevel.Error);

    internal void OnOrdersHistoryAdded(OrderHistory orderHistory) => this.OrdersHistoryAdded?.Invoke(orderHistory);
}
