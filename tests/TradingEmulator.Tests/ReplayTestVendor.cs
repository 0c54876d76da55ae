using System.Collections.Concurrent;
using EmulatorBasedHelper;
using TradingEmulator;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingEmulator.Tests;

/// <summary>
/// A replay vendor on 008's TradeServerEmulatorVendorSelfQuoteGenerator, joined as 035's Market Replay joins it: the
/// connection's settings carry the snapshot (accounts, assets, symbols) and the symbols' fee settings; its main loop
/// replays books (here the ones the test feeds instead of a quotes file) into the emulator, whose time is the last
/// book's time.
/// </summary>
public sealed class ReplayTestVendor : TradeServerEmulatorVendorSelfQuoteGenerator
{
    public const string VENDOR_NAME = "Emulated broker (tests)";
    public const string SNAPSHOT = "SnapshotStream";
    public const string FEES = "Fees";

    private readonly ConcurrentQueue<QuotesHolder> quotes = new();
    private readonly SemaphoreSlim pending = new(0);
    private DateTime lastQuoteTime;
    private int processed;

    protected override string VendorName => VENDOR_NAME;

    public override DateTime CurrentDateTimeUTC => this.lastQuoteTime;

    /// <summary>How many fed books the emulator has processed.</summary>
    public int Processed => Volatile.Read(ref this.processed);

    /// <summary>The emulator's temp folder of this connection.</summary>
    public string TempFolder => this.PathToTempFolder;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(ReplayTestVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem>
        {
            new SettingItemObject(SNAPSHOT, null),
            new SettingItemObject(FEES, null)
        }
    };

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var settings = connectRequestParameters.ConnectionSettings;
        if (settings.GetItemByPath(SNAPSHOT)?.Value is SnapshotData snapshot)
            this.dataSource.Reload(snapshot);

        if (settings.GetItemByPath(FEES)?.Value is IDictionary<string, FeeCalculationSettings> fees)
            foreach (var (symbolId, fee) in fees)
                this.CreateFeeCalculator(symbolId, fee);

        return base.Connect(connectRequestParameters);
    }

    /// <summary>Queues a book for the replay loop.</summary>
    public void Feed(DomWrapper dom)
    {
        this.quotes.Enqueue(new QuotesHolder { Dom = dom });
        this.pending.Release();
    }

    protected override void DelayMainSimulationLoopProcess(CancellationToken token)
    {
        try
        {
            this.pending.Wait(token);
        }
        catch (OperationCanceledException)
        {
        }
    }

    protected override void MainSimulationLoopProcess(CancellationToken token)
    {
        if (!this.quotes.TryDequeue(out var holder))
            return;

        this.lastQuoteTime = holder.QuoteTime;
        this.ProcessClearing(holder.Dom);
        this.ProcessNewDom(holder);
        Interlocked.Increment(ref this.processed);
    }

    protected override void SaveQuote1ToDb(Quote q1)
    {
    }

    protected override void SaveQuote3ToDb(Last q3)
    {
    }

    protected override void SaveMarkToDb(Mark mark)
    {
    }
}
