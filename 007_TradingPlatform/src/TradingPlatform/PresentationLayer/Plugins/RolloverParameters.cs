/*
 * Init-only bundle for a rollover: a map from one symbol to another, the kind of price adjustment,
 * and a custom adjustment value.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

public class RolloverParameters
{
    public Dictionary<Symbol, Symbol> SymbolsMap { get; init; }
    public RolloverPriceAdjustment PriceAdjustment { get; init; }
    public int CustomPriceAdjustmentValue { get; init; }
}
