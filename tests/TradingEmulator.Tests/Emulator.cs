using EmulatorBasedHelper;
using TradingEmulator;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingEmulator.Tests;

/// <summary>
/// One emulated broker connection through the core: a USD account with 10000, a symbol "ES" quoted in USD with lot
/// size 10 (one netted position per account), and books fed at replay times from 2024-01-02 10:00 (UTC).
/// </summary>
public sealed class Emulator : IDisposable
{
    public const string AccountId = "SIM-1";
    public const string SymbolId = "ES";
    public static readonly DateTime Start = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    private static readonly object InitLock = new();
    private static bool initialized;
    private int books;

    // The emulator's order types are named by its hidden string table, whose accessors return markers.
    public static string Market => DataChangeUtilities.낷();
    public static string Limit => DataChangeUtilities.냬();
    public static string Stop => DataChangeUtilities.냯();

    public Connection Connection { get; }
    public ReplayTestVendor Vendor => (ReplayTestVendor)this.Connection.Vendor;
    public Account Account => this.Connection.BusinessObjects.GetAccount(AccountId);
    public Symbol Symbol => this.Connection.BusinessObjects.GetSymbol(SymbolId);

    public Emulator(FeeCalculationSettings fee = null, Action<SnapshotData> adjust = null)
    {
        lock (InitLock)
        {
            if (!initialized)
                Core.Instance.Initialize();
            initialized = true;
        }

        var snapshot = new SnapshotData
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
        adjust?.Invoke(snapshot);

        var info = ReplayTestVendor.GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{ReplayTestVendor.VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem>
        {
            new SettingItemObject(ReplayTestVendor.SNAPSHOT, snapshot),
            new SettingItemObject(ReplayTestVendor.FEES, fee == null ? null : new Dictionary<string, FeeCalculationSettings> { [SymbolId] = fee })
        };
        this.Connection = Core.Instance.Connections.CreateConnection(info);
        var result = this.Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>Feeds a book (asks and bids as price/size pairs, best first) and waits until the emulator has processed it.</summary>
    public void Book((double Price, double Size)[] asks, (double Price, double Size)[] bids)
    {
        var n = Interlocked.Increment(ref this.books);
        this.Vendor.Feed(new DomWrapper
        {
            SymbolId = SymbolId,
            QuoteTime = Start.AddSeconds(n),
            Asks = asks.Select((l, i) => new PriceLevelItem { Id = "a" + i, Price = l.Price, Size = l.Size }).ToList(),
            Bids = bids.Select((l, i) => new PriceLevelItem { Id = "b" + i, Price = l.Price, Size = l.Size }).ToList()
        });
        WaitFor(() => this.Vendor.Processed >= n, "the book");
    }

    public TradingOperationResult Place(Side side, string orderTypeId, double quantity, double price = double.NaN, double triggerPrice = double.NaN)
        => Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = this.Symbol,
            Account = this.Account,
            Side = side,
            OrderTypeId = orderTypeId,
            Quantity = quantity,
            Price = price,
            TriggerPrice = triggerPrice,
            TimeInForce = TimeInForce.GTC
        });

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        this.Connection.Disconnect();

        // The vendor deletes its connection's temp folder; the vendor's folder above it goes once it is empty.
        var vendorFolder = Path.Combine(TradingPlatform.BusinessLayer.Utils.Const.TEMP_PATH, ReplayTestVendor.VENDOR_NAME);
        if (Directory.Exists(vendorFolder) && !Directory.EnumerateFileSystemEntries(vendorFolder).Any())
            Directory.Delete(vendorFolder);
    }
}
