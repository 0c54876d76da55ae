/*
 * Declares symbol and asset lookups; the aliases make SymbolInfo the internal symbol record and
 * AssetInfo the public symbol type.
 */
using System.Collections.Generic;
using HyperliquidVendor.Internal;
using SymbolInfo = HyperliquidVendor.Internal.HyperliquidSymbolInfo;
using AssetInfo = HyperliquidVendor.HyperliquidSymbol;

namespace HyperliquidVendor.Reserved;

internal interface ISymbolsProvider
{
	IList<SymbolInfo> GetSymbols();

	/// <summary>
	/// Try-style lookup where the bool reports a match.
	/// </summary>
	bool GetSymbols(string name, out SymbolInfo symbol);

	IList<AssetInfo> GetAssets();

	/// <summary>
	/// Returns a list, so a name can yield several symbols.
	/// </summary>
	IList<SymbolInfo> GetSymbols(string name);
}
