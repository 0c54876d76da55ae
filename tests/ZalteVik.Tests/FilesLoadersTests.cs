using SertificateValidatorShared;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using HistoryGateway.Client.Business.Http;
using HistoryGatewayServer;
using ZalteVik.Misc;

namespace ZalteVik.Tests;

public class FilesLoadersTests
{
    private static readonly DateTime Day1 = new(2024, 1, 2, 0, 0, 0, DateTimeKind.Utc);
    private static readonly DateTime Day2 = Day1.AddDays(1);

    static FilesLoadersTests()
    {
        // The local cache lies under Const.TEMP_PATH, i.e. under the temp folder: a fresh one for this run.
        var temp = Path.Combine(Path.GetTempPath(), "ZalteVikTests-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(temp);
        Environment.SetEnvironmentVariable("TMPDIR", temp);
    }

    private static string CachePath(string relative) => Path.Combine(Const.TEMP_PATH, "Quantower", "127.0.0.1", relative);

    private static void WaitForCache(string relative)
    {
        for (var i = 0; i < 100 && !File.Exists(CachePath(relative)); i++)
            Thread.Sleep(50);
        Thread.Sleep(100);
    }

    [Fact]
    public void TradesAreDownloadedParsedAndCached()
    {
        using var server = new DayFilesServer();
        server.AddDay("trades/T1", Day1, "TimeTicks,Price,Size,AggressorFlag,OpenInterest\n" +
            $"{Day1.AddHours(10).Ticks},100.5,2,Buy,7\n{Day1.AddHours(11).Ticks},100.25,1,Sell,7\n");
        server.AddDay("trades/T1", Day2, "TimeTicks,Price,Size,AggressorFlag,OpenInterest\n" +
            $"{Day2.AddHours(9).Ticks},101,3,None,8\n{Day2.AddHours(13).Ticks},102,1,Buy,8\n");
        var loader = TradesFilesLoader.Factory.CreateLoader(new QCacheClient(server.BaseUrl));
        var interval = new Interval<DateTime>(Day1.AddHours(10.5), Day2.AddHours(12));

        var result = loader.LoadTradesFromFiles("T1", interval, false, CancellationToken.None);

        Assert.Equal(interval, result.Interval);
        var items = result.History.Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { 100.25, 101 }, items.Select(i => i.Price));
        Assert.Equal(Day1.AddHours(11), items[0].TimeLeft);
        Assert.Equal(AggressorFlag.Sell, items[0].AggressorFlag);
        Assert.Equal(TickDirection.MinusTick, items[0].TickDirection);
        Assert.Equal(3, items[1].Volume);
        Assert.Equal(8, items[1].OpenInterest);

        // The second load reads the local copies; forceReload downloads again.
        WaitForCache("trades\\T1\\20240102");
        WaitForCache("trades\\T1\\20240103");
        Assert.Equal(2, loader.LoadTradesFromFiles("T1", interval, false, CancellationToken.None).History.Count);
        Assert.Equal(1, server.Requests["trades/T1/20240102"]);
        // A finished download stays shared until its task is dropped; wait for that before forcing a reload.
        var tasks = (System.Collections.IDictionary)loader.GetType().BaseType!.GetField("tasksCache", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.GetValue(loader)!;
        Assert.True(SpinWait.SpinUntil(() => tasks.Count == 0, 60000));
        Assert.Equal(2, loader.LoadTradesFromFiles("T1", interval, true, CancellationToken.None).History.Count);
        Assert.Equal(2, server.Requests["trades/T1/20240102"]);
    }

    [Fact]
    public void ConcurrentLoadsOfOneDayFile_EachGetItsOwnInterval()
    {
        using var server = new DayFilesServer();
        server.AddDay("trades/T3", Day1, "TimeTicks,Price,Size\n" +
            $"{Day1.AddHours(10).Ticks},10,1\n{Day1.AddHours(11).Ticks},11,1\n{Day1.AddHours(12).Ticks},12,1\n");
        var loader = TradesFilesLoader.Factory.CreateLoader(new QCacheClient(server.BaseUrl));
        var tasks = (System.Collections.IDictionary)loader.GetType().BaseType!.GetField("tasksCache", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.GetValue(loader)!;
        Assert.Equal(3, loader.LoadTradesFromFiles("T3", new Interval<DateTime>(Day1, Day1.AddHours(23)), false, CancellationToken.None).History.Count);
        WaitForCache("trades\\T3\\20240102");
        Assert.True(SpinWait.SpinUntil(() => tasks.Count == 0, 60000));

        // While another handle holds the local copy, a reload waits to delete it, so the first load is still running
        // when the second one asks for the same file.
        Task<TradingPlatform.BusinessLayer.History.Storage.HistoryInterval> later, earlier;
        using (new FileStream(CachePath("trades\\T3\\20240102"), FileMode.Open, FileAccess.Read, FileShare.None))
        {
            later = Task.Run(() => loader.LoadTradesFromFiles("T3", new Interval<DateTime>(Day1.AddHours(10.5), Day1.AddHours(23)), true, CancellationToken.None));
            Assert.True(SpinWait.SpinUntil(() => tasks.Count == 1, 10000));
            earlier = Task.Run(() => loader.LoadTradesFromFiles("T3", new Interval<DateTime>(Day1, Day1.AddHours(10.5)), true, CancellationToken.None));
            SpinWait.SpinUntil(() => tasks.Count == 2, 2000);
        }

        Assert.Equal(new[] { 11d, 12d }, later.Result.History.Cast<HistoryItemLast>().Select(i => i.Price));
        Assert.Equal(new[] { 10d }, earlier.Result.History.Cast<HistoryItemLast>().Select(i => i.Price));
    }

    [Fact]
    public void VolumeAnalysisLevelsAreLoadedByBlocks()
    {
        using var server = new DayFilesServer();
        server.AddDay("va/levels/1min/V1", Day1,
            "Price,Trades,Volume,BuyTrades,BuyVolume,SellTrades,SellVolume,MaxOneTradeVolume,MinDelta,MaxDelta\n" +
            "#2024-01-02T09:59:00Z\nTOTAL,1,1,1,1,0,0,1,0,1\n" +
            "#2024-01-02T10:00:00Z\nTOTAL,3,5,2,3,1,2,2,-1,2\n100.5,2,4,1,2,1,2,2,-1,1\n100.75,1,1,1,1,0,0,1,0,1\n" +
            "#2024-01-02T10:01:00Z\nTOTAL,1,2,0,0,1,2,2,-2,0\n");
        var loader = VolumeAnalysisFilesLoader.Factory.CreateLoader(new QCacheClient(server.BaseUrl));

        var result = loader.LoadVolumeAnalysisFromFiles("V1", new Interval<DateTime>(Day1.AddHours(10), Day1.AddHours(11)),
            Period.MIN1, true, false, CancellationToken.None);

        Assert.Equal(2, result.VolumeAnalysis.Count);
        var first = result.VolumeAnalysis[0];
        Assert.Equal(Day1.AddHours(10), first.TimeLeft.ToUniversalTime());
        Assert.Equal(5, first.Total.Volume);
        Assert.Equal(-1, first.Total.MinDelta);
        Assert.Equal(2, first.PriceLevels.Count);
        Assert.Equal(4, first.PriceLevels[100.5].Volume);
        Assert.Empty(result.VolumeAnalysis[1].PriceLevels);
    }

    [Fact]
    public void FailedListingIsNotKeptSoNextLoadRetries()
    {
        using var server = new DayFilesServer();
        var loader = TradesFilesLoader.Factory.CreateLoader(new QCacheClient(server.BaseUrl));
        var interval = new Interval<DateTime>(Day1, Day1.AddHours(23));

        Assert.Null(loader.LoadTradesFromFiles("T2", interval, false, CancellationToken.None));

        server.AddDay("trades/T2", Day1, $"TimeTicks,Price,Size\n{Day1.AddHours(1).Ticks},5,1\n");
        var item = (HistoryItemLast)Assert.Single(loader.LoadTradesFromFiles("T2", interval, false, CancellationToken.None).History);
        Assert.Equal(AggressorFlag.NotSet, item.AggressorFlag);
    }

    [Fact]
    public void SignatureGuardRefusesUnsignedAssembly()
    {
        Assert.False(SertificateValidator.IsAssemblyHasCorrectCertificate(typeof(TradesFilesLoader).Assembly.Location));
    }
}
