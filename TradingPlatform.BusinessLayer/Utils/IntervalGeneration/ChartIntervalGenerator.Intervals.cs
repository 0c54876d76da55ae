namespace TradingPlatform.BusinessLayer.Utils.IntervalGeneration
{
    public partial class ChartIntervalGenerator
    {
        private readonly List<Interval<DateTime>> intervals = new();

        /// <summary>The bar intervals walked so far by <see cref="MoveUntil"/>, from the one the generator started in.</summary>
        public IReadOnlyList<Interval<DateTime>> Intervals => this.intervals;

        /// <summary>Walks bar by bar until the bar that holds the time (the TPO chart's profile frames), keeping each.</summary>
        public new void MoveUntil(DateTime time)
        {
            if (this.intervals.Count == 0)
                this.intervals.Add(this.Current);
            var utc = DateTime.SpecifyKind(time, DateTimeKind.Utc);
            while (this.Current.To <= utc)
            {
                var previous = this.Current;
                this.MoveNext();
                if (this.Current.To <= previous.To)
                    break;
                this.intervals.Add(this.Current);
            }
        }
    }
}
