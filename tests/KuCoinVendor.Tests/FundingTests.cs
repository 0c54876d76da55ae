using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Tests;

/// <summary>Funding of a perpetual contract (the part's funding poller and watcher), behind the guard.</summary>
[Collection(KuCoinCollection.Name)]
public sealed class FundingTests
{
    private readonly KuCoinFixture fixture;

    public FundingTests(KuCoinFixture fixture) => this.fixture = fixture;

    // Funding job: a quote subscription of a perpetual brings its funding rate and next funding time as a day bar; once
    // that time has passed at the exchange, the watcher/poller bring the next funding time.
    [Fact]
    public void PerpetualFundingReachesTheSymbol_AndMovesOnAtFundingTime()
    {
        var next = DateTime.UtcNow.AddSeconds(3);
        next = next.AddTicks(-(next.Ticks % TimeSpan.TicksPerMillisecond));
        fixture.Server.SetFunding("XBTUSDTM", 0.0001, next, TimeSpan.FromMinutes(1));
        var connection = BehindGuardKuCoinVendor.CreateConnection(string.Empty, fixture.Server.HttpUrl);
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        var bars = new System.Collections.Concurrent.ConcurrentQueue<DayBar>();
        var symbol = connection.BusinessObjects.GetSymbol("XBTUSDTM");
        DayBarHandler onDayBar = (_, bar) => bars.Enqueue(bar);
        symbol.NewDayBar += onDayBar;
        try
        {
            fixture.WaitFor(() => bars.Any(b => b.FundingTime == next), "the funding");
            Assert.Equal(0.0001, bars.First(b => b.FundingTime == next).FundingRate);
            Assert.True(SpinWait.SpinUntil(() => bars.Any(b => b.FundingTime == next.AddMinutes(1)), TimeSpan.FromSeconds(60)), "the next funding time");
        }
        finally
        {
            symbol.NewDayBar -= onDayBar;
            connection.Disconnect();
        }
    }

    // Fault: the first change after seeding a contract's funding dropped the new funding time (the watcher then lost
    // the contract).
    [Fact]
    public void FirstFundingChangeAfterSeeding_TakesTheNewFundingTime()
    {
        var funding = new global::KuCoinVendor.API.DerivativeExchange.DerivativeFundingRate();
        funding.Update(new 납.FundingContract { FundingRate = 0.0001, nextFundingRateDateTime = 1000 });
        Assert.True(funding.Update((냬.IFundingRecord)new 납.ContractFunding { nextFundingRateDateTime = 2000 }));
        Assert.Equal((0.0001, DateTimeOffset.FromUnixTimeMilliseconds(2000).UtcDateTime), (funding.FundingRate, funding.NextFundingTime));
    }
}
