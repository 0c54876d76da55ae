using BybitV5API.API;
using BybitV5API.API.Models;
using System.Text;

namespace BybitV5API.Utils;

/// <summary>
/// Provides helper methods for interacting with the Bybit API, including methods for generating position IDs and
/// determining position indices.
/// </summary>
/// <remarks>
/// This class is intended to simplify common interactions with the Bybit API, offering utility functions that
/// abstract away some of the manual steps required for tasks such as position tracking. All methods in this class are
/// static and stateless, allowing for straightforward integration into existing workflows. This helper is particularly
/// useful for applications that need to programmatically manage positions based on symbol and side information from
/// Bybit. No external dependencies are required beyond the Bybit API client and its models.
/// </remarks>
public class BybitApiHelper
{
    /// <summary>
    /// Generates a unique position identifier by combining the specified Bybit symbol identifier with an optional side
    /// indicator.
    /// </summary>
    /// <param name="bybitSymbolId">The Bybit symbol identifier to use as the base for the position ID. Cannot be null or empty.</param>
    /// <param name="side">An optional value indicating the side of the position. If specified, the returned identifier includes the side as a
    /// suffix; otherwise, only the symbol identifier is returned.</param>
    /// <returns>A string representing the generated position ID. If <paramref name="side"/> is specified, the result is in the
    /// form "bybitSymbolId_side"; otherwise, it is the same as <paramref name="bybitSymbolId"/>.</returns>
    public static string GeneratePositionId(string bybitSymbolId, BybitSide? side = null)
    {
        // A null side yields the bare symbol id; otherwise the side's EnumMember text is appended,
        // so for a side whose attribute text is "Buy", "BTCUSDT" becomes "BTCUSDT_Buy".
        return side is null 
            ? bybitSymbolId 
            : new StringBuilder(bybitSymbolId).Append('_').Append(side.GetEnumMember()).ToString();
    }

    /// <summary>
    /// Generates a unique position identifier based on the specified Bybit symbol identifier and position index.
    /// </summary>
    /// <param name="bybitSymbolId">The unique identifier of the Bybit symbol for which to generate the position ID. Cannot be null or empty.</param>
    /// <param name="positionIdx">The position index that determines which position ID variant to generate. If specified as BuySide or SellSide, the
    /// corresponding position ID is returned; otherwise, the base symbol ID is used.</param>
    /// <returns>A string representing the generated position ID for the specified symbol and position index. Returns only the
    /// symbol ID if <paramref name="positionIdx"/> is null or represents OneWay.</returns>
    public static string GeneratePositionId(string bybitSymbolId, BybitPositionIdx? positionIdx = null)
    {
        // Maps the index back to a side so both overloads build identical ids; OneWay, null and
        // any other index fall through to the bare symbol id.
        return GeneratePositionId(bybitSymbolId, positionIdx switch
        {
            BybitPositionIdx.BuySide => BybitSide.Buy,
            BybitPositionIdx.SellSide => BybitSide.Sell,
            _ => null
        });
    }

    /// <summary>
    /// Returns OneWay whenever the symbol has no position mode or is in one-way mode, regardless of
    /// side. In any other mode the side picks the buy or sell index, and an unmapped side value
    /// gives null.
    /// </summary>
    public static BybitPositionIdx? GetPositionIdx(BybitSymbol symbol, BybitSide? side)
    {
        // side.Value is read only in the non-one-way branch, so a null side there throws
        // InvalidOperationException rather than returning null.
        return symbol.PositionMode is null || symbol.PositionMode == BybitPositionMode.OneWay
            ? BybitPositionIdx.OneWay
            : side.Value switch
            {
                BybitSide.Buy => BybitPositionIdx.BuySide,
                BybitSide.Sell => BybitPositionIdx.SellSide,
                _ => null
            };
    }
}
