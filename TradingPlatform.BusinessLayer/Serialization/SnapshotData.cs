using ProtoBuf;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>The state of a connection at one moment, as messages: its symbols, accounts, orders, positions and trades.</summary>
[ProtoContract]
public partial class SnapshotData
{
    [ProtoMember(1)]
    public List<MessageSymbol> SymbolMessages { get; set; } = new();
    [ProtoMember(2)]
    public List<MessageAccount> AccountMessages { get; set; } = new();
    [ProtoMember(3)]
    public List<MessageOpenOrder> OrderMessages { get; set; } = new();
    [ProtoMember(4)]
    public List<MessageOpenPosition> PositionMessages { get; set; } = new();
    [ProtoMember(5)]
    public List<MessageTrade> TradeMessages { get; set; } = new();

    public static SnapshotData Create(Connection connection)
    {
        var objects = connection.BusinessObjects;
        return new SnapshotData
        {
            SymbolMessages = objects.Symbols.Select(s => new MessageSymbol(s.Id)
            {
                Name = s.Name,
                Description = s.Description,
                SymbolType = s.SymbolType,
                ProductAssetId = s.Product?.Id,
                QuotingCurrencyAssetID = s.QuotingCurrency?.Id,
                LotSize = s.LotSize,
                MinLot = s.MinLot,
                MaxLot = s.MaxLot,
                LotStep = s.LotStep,
                HistoryType = s.HistoryType
            }).ToList(),
            AccountMessages = objects.Accounts.Select(a => new MessageAccount
            {
                AccountId = a.Id,
                AccountName = a.Name,
                AssetId = a.AccountCurrency?.Id,
                Balance = a.Balance
            }).ToList(),
            OrderMessages = objects.Orders.Select(o => new MessageOpenOrder(o.Symbol?.Id)
            {
                OrderId = o.Id,
                AccountId = o.Account?.Id,
                OrderTypeId = o.OrderTypeId,
                Side = o.Side,
                Price = o.Price,
                TriggerPrice = o.TriggerPrice,
                TotalQuantity = o.TotalQuantity,
                FilledQuantity = o.FilledQuantity,
                AverageFillPrice = o.AverageFillPrice,
                TimeInForce = o.TimeInForce,
                Status = o.Status,
                LastUpdateTime = o.LastUpdateTime,
                PositionId = o.PositionId,
                Comment = o.Comment
            }).ToList(),
            PositionMessages = objects.Positions.Select(p => new MessageOpenPosition(p.Symbol?.Id)
            {
                PositionId = p.Id,
                AccountId = p.Account?.Id,
                Side = p.Side,
                Quantity = p.Quantity,
                OpenPrice = p.OpenPrice,
                OpenTime = p.OpenTime
            }).ToList(),
            TradeMessages = objects.Trades.Select(t => t.BuildMessage()).ToList()
        };
    }
}
