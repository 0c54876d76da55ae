namespace 낙;

using System.Globalization;
using BinanceAPI.Models.Constants;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// The trading side of the message factory: the account, its balances, the exchange's orders and fills as the platform's
/// messages, and the platform's order requests as the exchange's queries. The exchange's names (order types, statuses,
/// sides, times in force) are 077's constants.
/// </summary>
internal partial class VendorFactory
{
    /// <summary>The one account of the connection; its id is the connection's vendor name.</summary>
    private protected string AccountId => this.vendorContext.VendorName;

    /// <summary>The account: named as the user chose, else by its id.</summary>
    public virtual MessageAccount 낿() => this.AccountWorker is { } worker ? this.OwnAccount(worker.Create(this.vendorContext)) : new MessageCryptoAccount
    {
        AccountId = this.AccountId,
        AccountName = string.IsNullOrEmpty(this.vendorContext.Settings?.AccountCustomName) ? this.AccountId : this.vendorContext.Settings.AccountCustomName,
        NettingType = NettingType.None,
    };

    /// <summary>An asset's balance: free and locked, their sum, and its worth in USDT and BTC where a cross rate is known.</summary>
    public virtual MessageCryptoAssetBalances 낿(BinanceAccountBalance balance)
    {
        var free = (double)(balance.Free ?? 0m);
        var locked = (double)(balance.Locked ?? 0m);
        var total = free + locked;
        return new MessageCryptoAssetBalances
        {
            AccountId = this.AccountId,
            AssetId = balance.Asset,
            AvailableBalance = free,
            ReservedBalance = locked,
            TotalBalance = total,
            Equity = total,
            TotalInUSD = this.낿(balance.Asset, "USDT", out var usd) ? total * usd : double.NaN,
            TotalInBTC = this.낿(balance.Asset, "BTC", out var btc) ? total * btc : double.NaN,
        };
    }

    /// <summary>The rate of one asset in another (1 for the same asset), from the prices the cross rate cache has seen.</summary>
    private protected bool 낿(string from, string to, out double rate)
    {
        if (from == to)
        {
            rate = 1;
            return true;
        }

        return this.vendorContext.Cache.CrossRate.TryGetCrossRate(from, to, out rate);
    }

    /// <summary>An order of the exchange as the platform's open order.</summary>
    public virtual MessageOpenOrder 낒(BinanceOrder order)
    {
        var message = new MessageOpenOrder(order.Symbol)
        {
            OrderId = order.OrderId.ToString(CultureInfo.InvariantCulture),
            AccountId = this.AccountId,
            OrderTypeId = ToPlatformOrderType(order.OrderType),
            Side = ToSide(order.Side),
            Price = order.Price > 0 ? (double)order.Price : double.NaN,
            TriggerPrice = order.StopPrice > 0 ? (double)order.StopPrice : double.NaN,
            TotalQuantity = (double)order.OriginQuantity,
            FilledQuantity = (double)order.ExecutedQuantity,
            AverageFillPrice = order.ExecutedQuantity > 0 ? (double)(order.CumulativeQuoteQuantity / order.ExecutedQuantity) : double.NaN,
            TimeInForce = this.낭(order.TimeInForce),
            Status = ToStatus(order.Status),
            OriginalStatus = order.Status,
            LastUpdateTime = order.GetCreatedTime().AsUnixMillisecondsToDateTime(),
        };

        this.낿(message, order);
        return message;
    }

    /// <summary>What a market's factory adds to an open order.</summary>
    private protected virtual void 낿(MessageOpenOrder message, BinanceOrder order)
    {
    }

    /// <summary>An order as a row of the orders history.</summary>
    public virtual MessageOrderHistory 낭(BinanceOrder order) => new(this.낒(order));

    public virtual MessageCloseOrder 낿(BinanceOrder order) => new()
    {
        OrderId = order.OrderId.ToString(CultureInfo.InvariantCulture),
    };

    /// <summary>A fill of an execution report: its last executed price and quantity, and its commission as the fee.</summary>
    public virtual MessageTrade 낿(BinanceExecution execution) => new(execution.Symbol)
    {
        TradeId = execution.TradeId.ToString(CultureInfo.InvariantCulture),
        AccountId = this.AccountId,
        OrderId = execution.OrderId.ToString(CultureInfo.InvariantCulture),
        OrderTypeId = ToPlatformOrderType(execution.OrderType),
        Side = ToSide(execution.Side),
        Price = (double)execution.LastExecutedPrice,
        Quantity = (double)execution.LastExecutedQuantity,
        DateTime = execution.TransactionTime.AsUnixMillisecondsToDateTime(),
        Fee = string.IsNullOrEmpty(execution.CommissionAsset) ? null : new PnLItem { AssetID = execution.CommissionAsset, Value = -(double)execution.CommissionAmount },
    };

    /// <summary>The cancel query of an order the cache holds: symbol and exchange order id.</summary>
    public virtual BinanceCancelOrderQueryParams 낿(CancelOrderRequestParameters parameters) => new()
    {
        Symbol = parameters.Order?.Symbol?.Id ?? this.CachedSymbol(parameters.OrderId),
        OrderId = long.TryParse(parameters.OrderId, NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) ? id : null,
    };

    /// <summary>The cancel query of the order a modification replaces.</summary>
    public virtual BinanceCancelOrderQueryParams 낿(ModifyOrderRequestParameters parameters) => new()
    {
        Symbol = parameters.Symbol?.Id ?? this.CachedSymbol(parameters.OrderId),
        OrderId = long.TryParse(parameters.OrderId, NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) ? id : null,
    };

    /// <summary>An OCO pair: a limit at the price and a stop at the trigger price, for the request's quantity.</summary>
    public virtual BinanceNewOCOQueryParams 낒(OrderRequestParameters parameters) => new()
    {
        Symbol = parameters.Symbol?.Id,
        Side = parameters.Side == Side.Buy ? BinanceSide.BUY : BinanceSide.SELL,
        Quantity = (decimal)parameters.Quantity,
        Price = (decimal)parameters.Price,
        StopPrice = (decimal)parameters.TriggerPrice,
    };

    /// <summary>The order type of an order as reports show it.</summary>
    public virtual string 넌(BinanceOrder order) => ToPlatformOrderType(order.OrderType);

    public virtual TimeInForce 낭(string timeInForce) => timeInForce switch
    {
        BinanceTimeInForce.IOC => TimeInForce.IOC,
        BinanceTimeInForce.FOK => TimeInForce.FOK,
        BinanceTimeInForce.GTC => TimeInForce.GTC,
        _ => TimeInForce.Default,
    };

    /// <summary>A status as reports show it: the platform's name of it.</summary>
    public virtual string 낒(string status) => ToStatus(status).ToString();

    private string CachedSymbol(string orderId) => orderId != null && this.vendorContext.Cache.Orders.TryGetValue(orderId, out var order) ? order.Symbol : null;

    private static Side ToSide(string side) => side == BinanceSide.SELL ? Side.Sell : Side.Buy;

    private static OrderStatus ToStatus(string status) => status switch
    {
        BinanceOrderStatus.NEW => OrderStatus.Opened,
        BinanceOrderStatus.PARTIALLY_FILLED => OrderStatus.PartiallyFilled,
        BinanceOrderStatus.FILLED => OrderStatus.Filled,
        BinanceOrderStatus.CANCELED or BinanceOrderStatus.EXPIRED => OrderStatus.Cancelled,
        BinanceOrderStatus.REJECTED => OrderStatus.Refused,
        _ => OrderStatus.Unspecified,
    };

    /// <summary>The exchange's name of a platform order type (the plain ones; others go as they are).</summary>
    private protected static string ToExchangeOrderType(string orderTypeId) => orderTypeId switch
    {
        OrderType.Limit => BinanceOrderType.LIMIT,
        OrderType.Market => BinanceOrderType.MARKET,
        OrderType.Stop => BinanceOrderType.STOP_LOSS,
        OrderType.StopLimit => BinanceOrderType.STOP_LOSS_LIMIT,
        _ => orderTypeId,
    };

    private protected static string ToPlatformOrderType(string orderType) => orderType switch
    {
        BinanceOrderType.LIMIT => OrderType.Limit,
        BinanceOrderType.MARKET => OrderType.Market,
        BinanceOrderType.STOP_LOSS => OrderType.Stop,
        BinanceOrderType.STOP_LOSS_LIMIT => OrderType.StopLimit,
        _ => orderType,
    };
}
