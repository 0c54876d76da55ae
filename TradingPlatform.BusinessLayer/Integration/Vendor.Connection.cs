namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>The name of a vendor's connection-kind setting, and the kinds it offers for a real and a demo account.</summary>
    public const string CONNECTION = "Connection";
    public const string CONNECTION_REAL = "Real";
    public const string CONNECTION_DEMO = "Demo";

    /// <summary>The name of the settings group that holds a connection's login (user, password, connection kind).</summary>
    public const string LOGIN_PARAMETERS = "Login parameters";
}
