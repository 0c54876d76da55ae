using EmulatorBasedHelper;
using ProtoBuf;
using Serializer = ProtoBuf.Serializer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace BacktestVendors.Tests;

/// <summary>
/// The stored history a backtest replays: a USD account with 10000 and a symbol "ES" (lot size 10), and a quotes file
/// of books written as the platform's quotes cache is (length-prefixed protobuf QuotesHolder records).
/// </summary>
internal static class History
{
    public const string AccountId = "SIM-1";
    public const string SymbolId = "ES";
    public static readonly DateTime Start = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
    private static readonly object InitLock = new();
    private static bool initialized;

    public static void InitializeCore()
    {
        lock (InitLock)
        {
            if (!initialized)
                Core.Instance.Initialize();
            initialized = true;
        }
    }

    public static SnapshotData Snapshot() => new()
    {
        AssetsMessages = { new MessageAsset { Id = "USD", Name = "USD", MinimumChange = 0.01 } },
        AccountMessages = { new MessageAccount { AccountId = AccountId, AccountName = AccountId, AssetId = "USD", Balance = 10000 } },
        SymbolMessages =
        {
            new MessageSymbol(SymbolId)
            {
                Name = SymbolId, SymbolType = SymbolType.Futures, QuotingCurrencyAssetID = "USD", ProductAssetId = "USD",
                LotSize = 10, QuotingType = SymbolQuotingType.LotSize, NettingType = NettingType.OnePosition,
                VariableTickList = new List<VariableTick> { new(0.25) }
            }
        }
    };

    public static List<SymbolAdditionalParametersParameters> SymbolParams() => new()
    {
        new SymbolAdditionalParametersParameters { UniqueId = SymbolId, Fee = new FeeCalculationSettings { Measurement = FeeMeasurement.LotSize, AccrualType = FeeAccrualType.Volume, FeeValue = 1 }, ClearingParameters = new ClearingParameters() }
    };

    /// <summary>Writes one book per (second after Start, best ask, best bid) and returns the file's path.</summary>
    public static string WriteQuotesFile(params (int Second, double Ask, double Bid)[] books)
    {
        var path = Path.Combine(Path.GetTempPath(), $"quotes-{Guid.NewGuid():N}.cache");
        using var file = File.Create(path);
        foreach (var (second, ask, bid) in books)
        {
            Serializer.SerializeWithLengthPrefix(file, new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = SymbolId,
                    QuoteTime = Start.AddSeconds(second),
                    Asks = new List<PriceLevelItem> { new() { Id = "a", Price = ask, Size = 5 } },
                    Bids = new List<PriceLevelItem> { new() { Id = "b", Price = bid, Size = 5 } }
                }
            }, PrefixStyle.Base128);
        }
        return path;
    }

    /// <summary>Each vendor deletes its connection's temp folder on disconnect; the vendor's folder goes once it is empty.</summary>
    public static void RemoveEmptyVendorFolder(string vendorName)
    {
        var folder = Path.Combine(TradingPlatform.BusinessLayer.Utils.Const.TEMP_PATH, vendorName);
        try
        {
            if (Directory.Exists(folder) && !Directory.EnumerateFileSystemEntries(folder).Any())
                Directory.Delete(folder);
        }
        catch (IOException)
        {
            // Tests of other classes run at the same time and may remove or fill the folder first.
        }
    }

    public static void WaitFor(Func<bool> condition, string what, int seconds = 20)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(seconds)), "Timed out waiting for " + what);
}
