namespace TradingPlatform.BusinessLayer;

public partial class Account : BusinessObject, IAdditionalInfoEntity
{
    private AdditionalInfoCollection additionalInfo;

    protected override string GetConnectionId() => this.ConnectionId;

    /// <summary>The account's extra facts from its vendor (empty where it sent none).</summary>
    public AdditionalInfoCollection AdditionalInfo
    {
        get => this.additionalInfo ??= new AdditionalInfoCollection();
        internal set => this.additionalInfo = value;
    }

    /// <summary>A real account of a connection, or a placeholder made without one.</summary>
    public BusinessObjectState State => this.Connection == null ? BusinessObjectState.Fake : BusinessObjectState.Real;

    /// <summary>Whether trading on the account is locked by its broker.</summary>
    public bool LockedForTrading { get; internal set; }

    public bool IsLocked() => this.LockedForTrading;

    /// <summary>The name shown for the account: the user's own name for it, where one is set.</summary>
    public string GetCurrentName() => Core.Instance.CustomAccountPropertiesProvider.GetCustomName(this) ?? this.Name;

    /// <summary>What finds this account again: its connection and id.</summary>
    public BusinessObjectInfo CreateInfo() => new() { ConnectionId = this.ConnectionId, Id = this.Id };
}
