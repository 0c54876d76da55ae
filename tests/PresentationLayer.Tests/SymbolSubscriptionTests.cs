using TradingPlatform.BusinessLayer;

namespace PresentationLayer.Tests;

public class SymbolSubscriptionTests
{
    [Fact]
    public void QuoteHandlersAddedFromManyThreadsAtOnce_AllReceiveTheNextQuote()
    {
        var symbol = TestMarket.AddSymbol("SUB");
        const int threads = 8, perThread = 20000;
        var received = new bool[threads * perThread];
        using var start = new Barrier(threads);
        var tasks = Enumerable.Range(0, threads).Select(t => Task.Factory.StartNew(() =>
        {
            start.SignalAndWait();
            for (int i = 0; i < perThread; i++)
            {
                int slot = t * perThread + i;
                symbol.NewQuote += (_, _) => received[slot] = true;
            }
        }, TaskCreationOptions.LongRunning)).ToArray();
        Assert.True(Task.WaitAll(tasks, TimeSpan.FromSeconds(60)), "the subscriptions");

        TestMarket.Vendor.PushQuote(symbol.Id, 99.5, 100.5);

        Assert.True(SpinWait.SpinUntil(() => received.All(r => r), TimeSpan.FromSeconds(60)), $"{received.Count(r => !r)} of {received.Length} handlers got no quote");
    }
}
