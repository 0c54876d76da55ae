// Absent from the repository: the base of the history emulator's quote makers (EveryPriceInsideBar), written from
// its six subclasses: the symbol they quote, the tick-by-tick flag and the volume multiplier with its rounding.
using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.PresentationLayer.Plugins.HistoryEmulator.EveryPriceInsideBar;

/// <summary>Turns history items (bars) into the quotes an emulated market replays.</summary>
internal abstract class QuoteMaker
{
    protected QuoteMaker(MessageSymbol symbol, bool needQuoteEveryTick, double volumeMultiplier)
    {
        this.MessageSymbol = symbol;
        this.NeedQuoteEveryTick = needQuoteEveryTick;
        this.VolumeMultiplier = volumeMultiplier;
    }

    public MessageSymbol MessageSymbol { get; }

    /// <summary>Whether a quote is wanted at every tick of the way (not only at the bar's prices).</summary>
    public bool NeedQuoteEveryTick { get; }

    /// <summary>The factor a history volume is multiplied by to get a quote's size.</summary>
    public double VolumeMultiplier { get; }

    public abstract IEnumerable<QuotesHolder> MakeQuotes(IHistoryItem[] items);

    /// <summary>The volume times the multiplier, rounded to the symbol's lot step; a positive volume gives at least one step.</summary>
    protected double RoundSize(double volume)
    {
        double size = volume * this.VolumeMultiplier;
        if (double.IsNaN(size) || size <= 0)
            return 0;
        double step = this.MessageSymbol?.LotStep > 0 ? this.MessageSymbol.LotStep : 1;
        double rounded = Math.Round(Math.Round(size / step, MidpointRounding.AwayFromZero) * step, 10);
        return rounded > 0 ? rounded : step;
    }
}
