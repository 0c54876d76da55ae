// Written for 044 from src/_'s BrokerOrder, BrokerPosition and BrokerTrade, the part's order, position and trade of
// the account stream: their base and the holder of the placeholder BrokerOrder compares its status with. (Their other
// hidden names are joined by alias in Missing/GlobalUsings.cs: the symbol 낷남 is the market definition (ValvatixSymbol),
// the converters 낷낤 ValvatixTypeConverters, OrderStorage's order 낷낓 BrokerOrder.)
namespace 낷;

/// <summary>The base of the account stream's items; nothing reads members of it.</summary>
internal abstract class 낷냸
{
}

/// <summary>
/// The placeholder a value stands under where the broker sent none. Its text is not in the repository: a marker made
/// from its own name.
/// </summary>
internal static class 낷냤
{
    internal const string noPropertyPlaceholder = "{noPropertyPlaceholder}";
}
