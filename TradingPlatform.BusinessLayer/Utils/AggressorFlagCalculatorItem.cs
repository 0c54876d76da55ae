namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// The side of trades of one symbol from its recent quotes (the DOM surface's processor): it keeps the last
/// <c>capacity</c> bid/ask pairs by time; a trade is judged against the latest pair at or before its time (the
/// oldest kept one where all are later), as AggressorFlagCalculator.CalculateAggressorFlag(bid, ask, price) does.
/// </summary>
public sealed class AggressorFlagCalculatorItem
{
    private readonly int capacity;
    private readonly List<(long Ticks, double Bid, double Ask)> quotes = new();

    public AggressorFlagCalculatorItem(int capacity)
    {
        this.capacity = Math.Max(1, capacity);
    }

    public void CollectBidAsk(long ticks, double bid, double ask)
    {
        lock (this.quotes)
        {
            this.quotes.Add((ticks, bid, ask));
            if (this.quotes.Count > this.capacity)
                this.quotes.RemoveAt(0);
        }
    }

    public AggressorFlag CalculateAggressorFlag(long ticks, double price)
    {
        lock (this.quotes)
        {
            if (this.quotes.Count == 0)
                return AggressorFlag.NotSet;

            var quote = this.quotes[0];
            for (int i = this.quotes.Count - 1; i >= 0; i--)
            {
                if (this.quotes[i].Ticks <= ticks)
                {
                    quote = this.quotes[i];
                    break;
                }
            }

            var flag = AggressorFlagCalculator.CalculateAggressorFlag(quote.Bid, quote.Ask, price);
            return flag;
        }
    }
}
