/*
 * Symbol mapping contract: maps are set from a dictionary keyed by SymbolComplexIdentifier, and
 * TryGetMappedSymbol reports through its bool whether a symbol was found for a parent identifier.
 */
using LocalCopyTradingPanel.Models;
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;

public interface ICopyTradingSymbolsMapper : ICustomizable, ICloneable
{
    LocalCopySymbolMap[] Maps { get; }
    void SetSymbolsMap(IDictionary<SymbolComplexIdentifier, LocalCopySymbolMap> map);
    bool TryGetMappedSymbol(SymbolComplexIdentifier parentSymbolId, out Symbol symbol);
    void UpdateMaps();
}
