/*
 * Holds the quote-generation options shared by derived parameter types: period, modelling schema,
 * per-bar price direction, tick step and trade aggregation. The settings list is left to each
 * subclass.
 */
namespace SimulationEnvironmentControls.Models;

using EmulatorBasedHelper;
using System;
using TradingPlatform.BusinessLayer;

public abstract class QuoteGenerationParametersBase : ICustomizable
{
    public abstract System.Collections.Generic.IList<SettingItem> Settings { get; set; }

    public Period Period { get; set; }
    public ModellingSchema ModellingSchema { get; set; }
    public bool AggregateTrades { get; set; }
    public TimeSpan AggregateTradesTime { get; set; }
    public EveryPriceInsideBarDirection EveryPriceInsideBarDirection { get; set; }
    public int TickSizeStep { get; set; }

    public QuoteGenerationParametersBase()
    {
        // New instances aggregate trades over a 500 ms window by default. The copy constructor
        // does not apply this default and takes the source's value instead.
        AggregateTradesTime = TimeSpan.FromMilliseconds(500);
    }

    public QuoteGenerationParametersBase(QuoteGenerationParametersBase parameters)
    {
        // Copies the six option properties one by one. Settings is abstract and is not copied
        // here.
        Period = parameters.Period;
        ModellingSchema = parameters.ModellingSchema;
        EveryPriceInsideBarDirection = parameters.EveryPriceInsideBarDirection;
        TickSizeStep = parameters.TickSizeStep;
        AggregateTrades = parameters.AggregateTrades;
        AggregateTradesTime = parameters.AggregateTradesTime;
    }
}
