using System;

namespace TradingPlatform.BusinessLayer.Utils
{
    // The chart files' names for the range's ends (h/chartA).
    public readonly partial struct Interval<T>
        where T : IComparable<T>
    {
        public T Min => this.From;

        public T Max => this.To;
    }
}
