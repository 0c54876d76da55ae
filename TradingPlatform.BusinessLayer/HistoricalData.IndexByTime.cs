namespace TradingPlatform.BusinessLayer
{
    public partial class HistoricalData
    {
        /// <summary>
        /// The index (counted from the origin) of the bar the time falls in, with the fraction of the way to the next
        /// bar's start (TPO chart, chart converters): 2.5 is halfway between the starts of bars 2 and 3. A time before
        /// the first bar gives -1; an empty history gives -1.
        /// </summary>
        public double GetIndexByTime(long ticks, SeekOriginHistory origin = SeekOriginHistory.End)
        {
            int count = this.Count;
            if (count == 0 || ticks < this[0, SeekOriginHistory.Begin].TicksLeft)
                return -1;

            int lo = 0, hi = count - 1;
            while (lo < hi)
            {
                int mid = (lo + hi + 1) / 2;
                if (this[mid, SeekOriginHistory.Begin].TicksLeft <= ticks)
                    lo = mid;
                else
                    hi = mid - 1;
            }

            double index = lo;
            if (lo < count - 1)
            {
                long left = this[lo, SeekOriginHistory.Begin].TicksLeft;
                long next = this[lo + 1, SeekOriginHistory.Begin].TicksLeft;
                if (next > left)
                    index += (double)(ticks - left) / (next - left);
            }
            return origin == SeekOriginHistory.Begin ? index : count - 1 - index;
        }
    }
}
