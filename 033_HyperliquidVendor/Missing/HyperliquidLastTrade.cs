using HyperliquidVendor.Models;

namespace HyperliquidVendor;

/// <summary>
/// One trade of the "trades" stream: the trade model under the name the vendor's handlers use.
/// </summary>
internal class HyperliquidLastTrade : HyperliquidTrade
{
}
