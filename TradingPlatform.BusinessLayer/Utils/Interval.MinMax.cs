namespace TradingPlatform.BusinessLayer.Utils
{
    public readonly partial struct Interval<T>
    {
        /// <summary>The smaller end (the chart's ruler measures from where the drag began, so From may exceed To).</summary>
        public T Min => this.From.CompareTo(this.To) <= 0 ? this.From : this.To;

        /// <summary>The larger end.</summary>
        public T Max => this.From.CompareTo(this.To) <= 0 ? this.To : this.From;

        /// <summary>Whether the range runs backwards (From after To).</summary>
        public bool IsReversal => this.From.CompareTo(this.To) > 0;
    }
}
