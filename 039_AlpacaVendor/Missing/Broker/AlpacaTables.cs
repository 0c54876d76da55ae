using Alpaca.Markets;
using AlpacaVendor;
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Broker
{
    /// <summary>
    /// The two fixed tables AlpacaBroker reads, absent from the repository and written from their callers:
    /// Exchanges, the exchanges (GetExchanges lists them, a symbol's exchange id is looked up in it) and BarTimeFrames, the bar
    /// periods history offers and the broker's time frame of each.
    /// </summary>
    internal static class AlpacaTables
    {
        public static readonly Dictionary<Alpaca.Markets.Exchange, ExchangeInfo> Exchanges = Enum.GetValues<Alpaca.Markets.Exchange>()
            .ToDictionary(e => e, e => new ExchangeInfo(e, e.ToString().ToUpperInvariant(), e.ToString()));

        public static readonly Dictionary<Period, BarTimeFrame> BarTimeFrames = new()
        {
            [Period.MIN1] = new BarTimeFrame(1, BarTimeFrameUnit.Minute),
            [Period.MIN5] = new BarTimeFrame(5, BarTimeFrameUnit.Minute),
            [Period.MIN15] = new BarTimeFrame(15, BarTimeFrameUnit.Minute),
            [Period.MIN30] = new BarTimeFrame(30, BarTimeFrameUnit.Minute),
            [Period.HOUR1] = new BarTimeFrame(1, BarTimeFrameUnit.Hour),
            [Period.HOUR4] = new BarTimeFrame(4, BarTimeFrameUnit.Hour),
            [Period.DAY1] = new BarTimeFrame(1, BarTimeFrameUnit.Day),
            [Period.WEEK1] = new BarTimeFrame(1, BarTimeFrameUnit.Week),
            [Period.MONTH1] = new BarTimeFrame(1, BarTimeFrameUnit.Month)
        };
    }
}
