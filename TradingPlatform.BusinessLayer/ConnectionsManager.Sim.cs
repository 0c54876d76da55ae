namespace TradingPlatform.BusinessLayer;

public sealed partial class ConnectionsManager
{
    /// <summary>A connection the program makes for its own use under a fixed id (046's Market Replay and Trading
    /// Simulator panels: the id names the connection their custom messages come from), with the vendor's settings, which
    /// the caller fills before it connects. Generic so that a call with a null settings list still means the settings
    /// overload.</summary>
    public ConnectionInfo CreateTechnicalConnectionInfo<TId>(string name, string vendorName, TId id)
        where TId : IConvertible
    {
        var vendorType = this.FindVendorType(vendorName);
        var info = this.CreateTechnicalConnectionInfo(name, vendorName, vendorType == null ? null : GetMetaData(vendorType)?.GetConnectionParameters?.Invoke());
        info.Id = id.ToString();
        return info;
    }
}
