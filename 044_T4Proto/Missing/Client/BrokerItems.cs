// Written for 044 from src/LorneRixClient's BrokerOrder, BrokerPosition and BrokerTrade, the part's order, position and trade of
// the account stream: their base and the holder of the placeholder BrokerOrder compares its status with.
namespace LorneRixClient;

/// <summary>The base of the account stream's items; nothing reads members of it.</summary>
internal abstract class BrokerItem
{
}

/// <summary>
/// The placeholder a value stands under where the broker sent none. Its text is not in the repository: a marker made
/// from its own name.
/// </summary>
internal static class Placeholders
{
    internal const string noPropertyPlaceholder = "{noPropertyPlaceholder}";
}
