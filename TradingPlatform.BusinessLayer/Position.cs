using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>An open position of a connection.</summary>
public partial class Position
{
    public string Id { get; private set; }
    public Symbol Symbol { get; private set; }
    public Account Account { get; private set; }
    public Side Side { get; private set; }
    public double Quantity { get; private set; }
    public double OpenPrice { get; private set; }
    public DateTime OpenTime { get; private set; }
    public string ConnectionId { get; private set; }
    public Connection Connection { get; private set; }

    public event Action<Position> Updated;

    internal Position(MessageOpenPosition message, Connection connection)
    {
        this.Connection = connection;
        this.ConnectionId = connection?.Id;
        this.Update(message);
    }

    internal void Update(MessageOpenPosition message)
    {
        this.Id = message.PositionId;
        this.Symbol = this.Connection?.BusinessObjects.GetSymbol(message.SymbolId);
        this.Account = this.Connection?.BusinessObjects.GetAccount(message.AccountId);
        this.Side = message.Side;
        this.Quantity = message.Quantity;
        this.OpenPrice = message.OpenPrice;
        this.OpenTime = message.OpenTime;
        this.ApplyDetails(message);
        this.Updated?.Invoke(this);
    }

    public override string ToString() => $"{this.Id} {this.Side} {this.Quantity} {this.Symbol} @ {this.OpenPrice}";
}
