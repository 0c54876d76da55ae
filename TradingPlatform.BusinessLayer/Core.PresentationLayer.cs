namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private CustomAccountPropertiesProvider customAccountPropertiesProvider;

    /// <summary>The user's own names for accounts.</summary>
    public CustomAccountPropertiesProvider CustomAccountPropertiesProvider => this.customAccountPropertiesProvider ??= new CustomAccountPropertiesProvider();

    /// <summary>The folder of the platform's program (where its parts and their folders are).</summary>
    public static string PlatformPath => Utils.Const.EXECUTING_FOLDER;

    /// <summary>The account of a connection by its id (connected connections; the first that has it where no connection is named).</summary>
    public Account GetAccount(BusinessObjectInfo info)
    {
        if (info?.Id == null)
            return null;
        return this.Connections.Connected
            .Where(c => info.ConnectionId == null || c.Id == info.ConnectionId)
            .Select(c => c.BusinessObjects.GetAccount(info.Id))
            .FirstOrDefault(a => a != null);
    }

    /// <summary>The symbol an info stands for (its connection's, or the first connected one's that has it).</summary>
    public Symbol GetSymbol(BusinessObjectInfo info)
        => info?.Id == null ? null : this.GetSymbol(new GetSymbolRequestParameters { ConnectionId = info.ConnectionId, SymbolId = info.Id }, info.ConnectionId);
}
