// Chart centre: the converter the chart gives each window over its main bars series (Chart.LoadingAndInput, the
// overlays, the range renderer); absent from the repository. It is the window's time/price converter
// (PointsCoverter) over the cash-item series: times are the bars' times, prices the window's scale.
// the chart's windows count bars from the right edge (i1 is the bar at the right edge, as the window's
// GetBarIndexByScreenX reads it), so the converter is the right-edge one; and the bars' times are read from the series'
// bar times: the base converters read a series' level 0 as its time, which the cash-item series gives as the bar's open
// price (every time was off the series: x 0, and a screen x gave a price as its time). It is also the window's
// coordinates converter (ChartWindow.CoordinatesConverter is its converter as IChartWindowCoordinatesConverter; it was null).
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class CashItemPointsCoverter : PointsCoverterI1IsRight, TradingPlatform.BusinessLayer.Chart.IChartWindowCoordinatesConverter
    {
        public CashItemPointsCoverter(ChartWindow window, ChartCashItemSeries cashItemSeries)
            : base(window, cashItemSeries)
        {
            this.CashItemSeries = cashItemSeries;
        }

        /// <summary>The bars the times are read from.</summary>
        public ChartCashItemSeries CashItemSeries { get; }

        private double Time(int index)
        {
            long left = 0, right = 0;
            this.CashItemSeries.GetTime(index, ref left, ref right);
            return left;
        }

        /// <summary>
        /// Fractional bar index of a time (interpolated between the bars around it; within the last bar, by its width);
        /// -1 off the series.
        /// </summary>
        private double FindTimeIndex(double time)
        {
            int lo = 0, hi = this.series.Count - 1;
            if (hi < 0 || time < this.Time(lo))
                return -1;
            long lastLeft = 0, lastRight = 0;
            this.CashItemSeries.GetTime(hi, ref lastLeft, ref lastRight);
            if (time >= lastLeft)
                return time == lastLeft ? hi : time < lastRight ? hi + (time - lastLeft) / (lastRight - lastLeft) : -1;
            while (hi - lo > 1)
            {
                int mid = (lo + hi) / 2;
                if (this.Time(mid) <= time)
                    lo = mid;
                else
                    hi = mid;
            }
            double t1 = this.Time(lo), t2 = this.Time(hi);
            return time <= t1 || t2 == t1 ? lo : time >= t2 ? hi : lo + (time - t1) / (t2 - t1);
        }

        public override double GetBarIndex(double timeX) => this.FindTimeIndex(timeX);

        public override double GetScreenX(double dataX, PointConverterSettings settings = null)
        {
            double index = this.FindTimeIndex(dataX);
            return index == -1 ? 0 : this.ScreenX(index);
        }

        private double ScreenX(double index)
        {
            double shift = (this.ww.im - this.ww.i1) * this.ww.XScale;
            return this.ww.ClientRectangle.Right - (this.ww.i1 - index) * this.ww.XScale - (shift < 0 ? 0 : shift);
        }

        public override double GetDataX(double x)
        {
            double fl = this.GetBarIndexByScreenX(x);
            if (fl == -1)
                return 0;
            int i = (int)fl;
            return fl == i || i == this.series.Count - 1 ? this.Time(i) : this.Time(i) + (this.Time(i + 1) - this.Time(i)) * (fl - i);
        }

        public System.DateTime GetTime(double x) => new((long)this.GetDataX(x), System.DateTimeKind.Utc);

        public double GetBarIndex(System.DateTime time) => this.FindTimeIndex(time.Ticks);

        public double GetChartX(System.DateTime time) => this.GetScreenX(time.Ticks);

        public double GetChartY(double price) => this.GetScreenY(price);
    }
}
