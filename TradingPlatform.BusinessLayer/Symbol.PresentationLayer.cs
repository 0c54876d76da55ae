namespace TradingPlatform.BusinessLayer;

public partial class Symbol : BusinessObject, IAdditionalInfoEntity
{
    private AdditionalInfoCollection additionalInfo;

    protected override string GetConnectionId() => this.ConnectionId;

    /// <summary>The symbol's extra facts from its vendor (empty where it sent none).</summary>
    public AdditionalInfoCollection AdditionalInfo
    {
        get => this.additionalInfo ??= new AdditionalInfoCollection();
        internal set => this.additionalInfo = value;
    }
}
