namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>The vendor's trading schedules.</summary>
    public virtual IList<MessageSessionsContainer> GetSessions(CancellationToken token) => new List<MessageSessionsContainer>();

    /// <summary>Every option series the vendor offers.</summary>
    public virtual IList<MessageOptionSerie> GetAllOptionSeries(CancellationToken token) => new List<MessageOptionSerie>();

    /// <summary>The operations (forms) the vendor offers on its accounts, e.g. deposit and withdrawal.</summary>
    public virtual IList<MessageAccountOperation> GetAccountOperations(CancellationToken token) => new List<MessageAccountOperation>();
}
