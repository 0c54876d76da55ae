namespace BinanceVendor.Infrastructure;

using global::BinanceVendor.Configuration;
using TradingPlatform.BusinessLayer;

/// <summary>
/// Builds a connection's components (endpoints, limiters, clients, context, sub-vendors) through the connection
/// builder the connection's name picks (VendorBuilderBase.Create in src/_/VendorBuilderBase.cs), running its steps in the order each needs the
/// former ones. A name no builder serves gives null, and Connect fails with its own message.
/// </summary>
internal static class ConnectionComponentsFactory
{
    public static BinanceVendorServices Create(ConnectionParameters parameters)
    {
        // The connection id is the connection's own id; the builders are picked by the name of the listed connection
        // it was made from.
        var connection = Core.Instance.Connections.All.FirstOrDefault(c => c.Id == parameters.ConnectionId);
        var name = connection?.Info?.ConnectionId ?? parameters.ConnectionId;

        낙.VendorBuilder builder;
        try
        {
            builder = 낗.VendorBuilderBase.Create(name, parameters.Settings);
        }
        catch (ArgumentException)
        {
            return null;
        }

        return 낙.OrderTypeBuilderExtensions.BuildAll(builder);
    }
}
