/*
 * Linearly weighted moving average over the smoother's stored bars, which are weighted 1, 2, 3 and
 * so on in enumeration order; the weighted open, high, low and close form a new bar with the
 * incoming bar's time span.
 */
namespace Smoothing
{
    internal sealed class LWMA : Smoothing.BarSmoother
    {
        public LWMA(int period): base(period) { }
        public override TradingPlatform.BusinessLayer.HistoryItemBar Smooth(TradingPlatform.BusinessLayer.HistoryItemBar item)
        {
            // Null until at least SmoothingPeriod bars are stored, which holds back output in the
            // Heiken Ashi chain.
            if (bars.Count < SmoothingPeriod)
            {
                return null;
            }
            TradingPlatform.BusinessLayer.HistoryItemBar _item = new TradingPlatform.BusinessLayer.HistoryItemBar() { TicksLeft = item.TicksLeft, TicksRight = item.TicksRight };
            double _sumHigh = 0;
            double _sumOpen = 0;
            double _sumClose = 0;
            double _sumLow = 0;
            // Divisor is the sum of weights 1 to SmoothingPeriod, e.g. period 3 gives 6; with
            // three stored closes 10, 11 and 13 the close is (10+22+39)/6 = 71/6, about 11.83.
            int _countSum = SmoothingPeriod * (SmoothingPeriod + 1) / 2;
            int _count = 1;
            foreach (TradingPlatform.BusinessLayer.HistoryItemBar bar in bars)
            {
                _sumHigh += bar.High * _count;
                _sumOpen += bar.Open * _count;
                _sumClose += bar.Close * _count;
                _sumLow += bar.Low * _count;
                _count++;
            }
            _item.High = _sumHigh / _countSum;
            _item.Open = _sumOpen / _countSum;
            _item.Close = _sumClose / _countSum;
            _item.Low = _sumLow / _countSum;
            return _item;
        }
    }
}
