using System.Collections.Generic;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The arbitrage symbols setting (written from its editor, 007's SettingItemArbitrageSymbolsViewController): the list of
/// valid legs (Value, a List of ArbitrageSymbol), the maximum quantities traded in the base and the quoting asset, and
/// the leg the last edit added, modified or removed (so the owner can follow the one change).
/// </summary>
public class SettingItemArbitageSymbols : SettingItemObject
{
    public decimal BaseMaxTradingQuantity { get; set; }

    public decimal QuotingMaxTradingQuantity { get; set; }

    /// <summary>The first valid leg: the quantities' units, step and precision are its product's and quoting currency's.</summary>
    public ArbitrageSymbol FirstArbitrageSymbol { get; set; }

    public ArbitrageSymbol AddedSymbol { get; set; }

    public ArbitrageSymbol ModifiedSymbol { get; set; }

    public ArbitrageSymbol RemovedSymbol { get; set; }

    public SettingItemArbitageSymbols()
    { }

    public SettingItemArbitageSymbols(string name, List<ArbitrageSymbol> value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }
}
