using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A fill of one of the user's orders.</summary>
public partial class Trade
{
    public string Id { get; internal set; }
    public Symbol Symbol { get; internal set; }
    public Account Account { get; internal set; }
    public string OrderId { get; internal set; }
    public string PositionId { get; internal set; }
    public string OrderTypeId { get; internal set; }
    public Side Side { get; internal set; }
    public double Price { get; internal set; }
    public double Quantity { get; internal set; }
    public DateTime DateTime { get; internal set; }
    public PnLItem GrossPnl { get; internal set; }
    public PnLItem Fee { get; internal set; }
    public string Comment { get; internal set; }
    public string ConnectionId { get; internal set; }

    internal Trade(MessageTrade message, Connection connection)
    {
        this.Id = message.TradeId;
        this.ConnectionId = connection?.Id;
        this.Symbol = connection?.BusinessObjects.GetSymbol(message.SymbolId);
        this.Account = connection?.BusinessObjects.GetAccount(message.AccountId);
        this.OrderId = message.OrderId;
        this.PositionId = message.PositionId;
        this.OrderTypeId = message.OrderTypeId;
        this.Side = message.Side;
        this.Price = message.Price;
        this.Quantity = message.Quantity;
        this.DateTime = message.DateTime;
        this.GrossPnl = message.GrossPnl;
        this.Fee = message.Fee;
        this.Comment = message.Comment;
        this.NetPnl = message.NetPnl;
        // the amounts' assets are the connection's assets of their ids (046's account performance groups trades by them)
        foreach (var item in new[] { message.GrossPnl, message.Fee, message.NetPnl })
            if (item != null && item.Asset == null && item.AssetID != null && connection != null)
                item.Asset = connection.BusinessObjects.GetOrCreateAsset(item.AssetID);
    }

    /// <summary>The message this trade is made of, to send elsewhere.</summary>
    public MessageTrade BuildMessage() => new()
    {
        TradeId = this.Id,
        SymbolId = this.Symbol?.Id,
        AccountId = this.Account?.Id,
        OrderId = this.OrderId,
        PositionId = this.PositionId,
        OrderTypeId = this.OrderTypeId,
        Side = this.Side,
        Price = this.Price,
        Quantity = this.Quantity,
        DateTime = this.DateTime,
        GrossPnl = this.GrossPnl,
        Fee = this.Fee,
        Comment = this.Comment,
        NetPnl = this.netPnl
    };
}
