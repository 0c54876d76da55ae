namespace BinanceVendor.Infrastructure;

using global::BinanceVendor.Configuration;

/// <summary>
/// Builds a connection's components (endpoints, limiters, clients, context, sub-vendors).
/// The sources build them through the connection builders of src/_/__.7.cs (낗납, picked by the connection id:
/// 낗남 COIN-M, 낗냖 USDT-M, 낗낺 margin, 낗낚 and 낗냴 spot). The USDT-M and spot bases (낗냖, 낗냴), the sub-vendor bases
/// (낗낒, 낙냝, 낙널) and most of what the builders create are absent from the sources, so the builders are not in this
/// build and no components can be built: Create gives null, and Connect fails with its own message for settings that
/// cannot be turned into components.
/// </summary>
internal static class ConnectionComponentsFactory
{
    public static 낙냉 Create(ConnectionParameters parameters) => null;
}
