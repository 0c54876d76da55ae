using PrinoZo;
using PrinoZo.Misc;
using PrinoZo.OrderTypes;
using SoldeZa.API;
using SoldeZa.API.Models;
using SoldeZa.API.Models.Authorization;
using SoldeZa.API.Models.Trading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace 넌;

/// <summary>
/// The vendor's trading connection, on the demo or the real server with the user's login (the facade names it
/// 넌.SoldeZaTradingVendor; the class is not in the repository): the market data of SoldeZaHistory, plus the user's account and orders.
/// An order exchanges the selling currency for the buying one: a buy of BTCEUR buys BTC with EUR.
/// </summary>
internal class SoldeZaTradingVendor : SoldeZaHistory
{
    private string userName;
    private readonly HashSet<long> reportedFills = new();
    private readonly HashSet<string> closedOrders = new();

    public SoldeZaTradingVendor(SoldeZaConfig config)
        : base(config)
    {
    }

    /// <summary>Logs in with the user's name and password; the server's refusal is the connection's.</summary>
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var settings = connectRequestParameters.ConnectionSettings;
        userName = settings.GetValue<string>(a.u.냯(), LOGIN_PARAMETER_USER);
        var password = settings.GetValue<string>(a.u.냯(), LOGIN_PARAMETER_PASSWORD);

        HttpClient.DeviceId ??= Guid.NewGuid().ToString("N");
        var login = GetResultWithoutExceptionHandle(HttpClient.AuthenticationApi.LoginAsync(
            new SoldeZaLoginRequest { Username = userName, Password = password }, connectRequestParameters.CancellationToken), out var error);
        if (error != null)
            return ConnectionResult.CreateFail(error.Message);

        HttpClient.JwtToken = login?.Token;
        return base.Connect(connectRequestParameters);
    }

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = userName, AccountName = userName } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType>
    {
        new SoldeZaLimitOrderType(tradingPairsForUsers, TimeInForce.GTC),
        new SoldeZaMarketOrderType(tradingPairsForUsers, TimeInForce.GTC)
    };

    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
    {
        var orders = GetResultWithoutExceptionHandle(HttpClient.TradingApi.GetOpenOrdersAsync(token), out var error);
        if (error != null)
            SendMessage(MessageDealTicket.CreateRefuseDealTicket(error.Message));
        return (orders ?? Array.Empty<SoldeZaOrder>()).Select(ToOpenOrder).Where(o => o != null).ToList();
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        string type = parameters.OrderTypeId == OrderType.Limit ? "limit" : parameters.OrderTypeId == OrderType.Market ? "market" : null;
        if (type == null || !TryParseProductAndQuoteCurrency(parameters.SymbolId, out var product, out var quote))
            return TradingOperationResult.CreateError(parameters.RequestId, $"Can't place a {parameters.OrderTypeId} order on {parameters.SymbolId}");

        // A market order is priced at the side it takes: a buy at the ask, a sell at the bid.
        double price = type == "limit" ? parameters.Price : parameters.Side == Side.Buy ? parameters.Symbol.Ask : parameters.Symbol.Bid;
        var request = parameters.Side == Side.Buy
            ? new SoldeZaSendOrderRequest { Type = type, BuyingCurrency = product, SellingCurrency = quote, BuyingQuantity = parameters.Quantity, SellingQuantity = parameters.Quantity * price }
            : new SoldeZaSendOrderRequest { Type = type, BuyingCurrency = quote, SellingCurrency = product, BuyingQuantity = parameters.Quantity * price, SellingQuantity = parameters.Quantity };

        var order = GetResultWithoutExceptionHandle(HttpClient.TradingApi.SendOrderAsync(request, parameters.CancellationToken), out var error);
        if (error != null)
            return TradingOperationResult.CreateError(parameters.RequestId, error.Message);

        ReportOrder(order);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, order.OrderId);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        GetResultWithoutExceptionHandle(HttpClient.TradingApi.CancelOrderAsync(parameters.OrderId, parameters.CancellationToken), out var error);
        if (error != null)
            return TradingOperationResult.CreateError(parameters.RequestId, error.Message);

        SendMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    /// <summary>The stream's market data, and the user's order updates (orderStatus) it carries.</summary>
    protected override void ProcessLatestPrices(SoldeZaData response)
    {
        base.ProcessLatestPrices(response);
        if (response.OrderStatus != null)
            ReportOrder(response.OrderStatus);
    }

    /// <summary>
    /// An order as the exchange reports it (a reply or an update): each fill not reported yet as a trade, then the
    /// open order, or once it is closed its history entry and its close (once: the reply and the update both tell).
    /// </summary>
    private void ReportOrder(SoldeZaOrder order)
    {
        if (ToOpenOrder(order) is not { } message)
            return;

        foreach (var fill in order.Fills ?? Array.Empty<SoldeZaFill>())
        {
            lock (reportedFills)
                if (!reportedFills.Add(fill.SequenceNumber ?? 0))
                    continue;
            SendMessage(new MessageTrade(message.SymbolId)
            {
                TradeId = fill.SequenceNumber.ToString(),
                AccountId = userName,
                OrderId = order.OrderId,
                OrderTypeId = message.OrderTypeId,
                Side = message.Side,
                Price = fill.Price ?? double.NaN,
                Quantity = fill.Quantity ?? 0,
                DateTime = (fill.Timestamp ?? 0).AsUnixMillisecondsToDateTime()
            });
        }

        if (!order.ClosedTime.HasValue)
        {
            SendMessage(message);
            return;
        }
        lock (closedOrders)
            if (!closedOrders.Add(order.OrderId))
                return;
        SendMessage(new MessageOrderHistory(message));
        SendMessage(new MessageCloseOrder { OrderId = order.OrderId });
    }

    /// <summary>The order as the terminal's open order of its symbol (null where it trades no listed symbol).</summary>
    private MessageOpenOrder ToOpenOrder(SoldeZaOrder order)
    {
        var symbolId = order?.MapToSymbol(symbolMap);
        if (symbolId == null)
            return null;

        var side = order.GetSide(symbolId);
        return new MessageOpenOrder(symbolId)
        {
            OrderId = order.OrderId,
            AccountId = userName,
            Side = side,
            OrderTypeId = order.Type == "market" ? OrderType.Market : OrderType.Limit,
            Price = order.GetPriceByTransactionSide(side),
            TotalQuantity = order.GetQuantityBySide(side),
            FilledQuantity = order.GetExecutedQuantityBySide(side),
            TimeInForce = TimeInForce.GTC,
            Status = order.ClosedTime.HasValue ? OrderStatus.Filled : OrderStatus.Opened
        };
    }
}
