using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Shared
{
    // The namespace the size calculators import (src/TradingPlatform/PresentationLayer/Plugins/Shared stays out).
}

namespace TradingPlatform.PresentationLayer.Plugins.SizeManipulating
{
    /// <summary>
    /// The base of the ladder's size calculators (absent from the repository; written from its five implementers): over a
    /// ladder model (its symbol and price levels), Calculate gives the value shown for one of the user's orders at its
    /// price (size ahead, size traded, levels quoted before…), NaN when it cannot be told.
    /// </summary>
    internal abstract class SizeManipulationCalculatorBase : IDisposable
    {
        protected Level2ModelBase Model { get; }

        protected SizeManipulationCalculatorBase(Level2ModelBase model)
        {
            Model = model;
        }

        public abstract double Calculate(ManipulationItem item);

        /// <summary>The id of the book level a level-2 quote stands for (the level's Id among a price's detailed levels).</summary>
        protected string GetLevelId(Level2Quote quote) => quote?.Id;

        public virtual void Dispose()
        {
        }
    }

    /// <summary>One of the user's orders as a size calculator sees it: its id and the price it rests at.</summary>
    internal class ManipulationItem
    {
        public string Id { get; set; }

        public double ValidPrice { get; set; }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.SizeManipulating.P2
{
    /// <summary>An order with the book (P2) quote of its own level: the level's id, priority and last update time.</summary>
    internal class P2ManipulationItem : ManipulationItem
    {
        public Level2Quote Quote { get; set; }
    }
}
