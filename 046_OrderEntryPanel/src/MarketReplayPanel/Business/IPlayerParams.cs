/*
 * Player parameters: a From–To range, a separate quote generation start with its flag, and a
 * symbol list edited through AddSymbol and RemoveSymbol. It also offers a lookup of the simulated
 * Symbol for an item, the current progress, and events named for range and symbol-list changes.
 */
using EmulatorBasedHelper.CustomMessages;
using SimulationEnvironmentControls.Models;
using System;
using TradingPlatform.BusinessLayer;

namespace MarketReplayPanel.Business;

internal interface IPlayerParams
{
    event Action SymbolItemsChanged;
    event Action RangeChanged;

    DateTime From { get; set; }
    DateTime To { get; set; }
    DateTime QuoteGenerationStartDateTime { get; set; }
    bool UseSepareteQuoteGenerationStartDateTime { get; set; }
    SymbolItem[] SymbolItems { get; }

    Symbol GetSimulatedSymbolByOriginal(SymbolItem symbolItem);
    SymbolItem AddSymbol();
    void RemoveSymbol(SymbolItem symboltem);

    CustomMessageEmulatorProgress CurrentProgressValue { get; }
}
