using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A trading account of a connection.</summary>
public partial class Account
{
    public string Id { get; internal set; }
    public string Name { get; internal set; }
    public double Balance { get; internal set; }
    public Asset AccountCurrency { get; internal set; }
    public string ConnectionId { get; internal set; }
    public Connection Connection { get; internal set; }

    internal Account(MessageAccount message, Connection connection)
    {
        this.Connection = connection;
        this.ConnectionId = connection?.Id;
        this.Update(message);
    }

    internal void Update(MessageAccount message)
    {
        this.Id = message.AccountId;
        this.Name = message.AccountName ?? message.AccountId;
        this.Balance = message.Balance;
        if (message.AccountAdditionalInfo != null)
            this.AdditionalInfo = new AdditionalInfoCollection(message.AccountAdditionalInfo.ToArray());
        if (message.AssetId != null)
            this.AccountCurrency = this.Connection?.BusinessObjects.GetOrCreateAsset(message.AssetId) ?? new Asset(message.AssetId);
    }

    public override string ToString() => this.Name;
}
