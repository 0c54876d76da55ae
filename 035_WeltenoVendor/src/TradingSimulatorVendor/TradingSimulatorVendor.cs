/*
 * Runs the trading emulator against market data taken from existing platform symbols. Connect
 * loads an optional snapshot, per-symbol fees and a map from emulator symbol ids to source
 * Symbols. That map serves history and volume requests and lets CreateQuoteGenerator attach a
 * QuoteGeneratorFromSymbol to each known symbol. Disconnect saves account and balance state to a
 * temp XML file unless a cache-removal request arrived first, and GetAccounts loads that file back
 * into the snapshot before delegating to the base. PlaceOrder refuses orders from non-crypto
 * accounts whose currency differs from the symbol's quote currency.
 */
using System.Collections.Concurrent;
using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomRequests;
using TradingEmulator.TradingSimulationWithExternalSorce;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingSimulatorVendor;

public sealed class TradingSimulatorVendor : TradeServerEmulatorVendorExternalQuoteGenerator
{
    private const string VENDOR_NAME = "Trading Simulator";
    private const string ACCOUNT_INFO_CACHE_FILE_NAME = "accountInfo.xml";
    /// <summary>
    /// Set to true by the cache-removal custom request and reset to false by each successful
    /// Connect. While it is true, Disconnect skips saving and RemoveTempFiles reports true to the
    /// base.
    /// </summary>
    private bool removeTempFiles;
    /// <summary>
    /// Maps an emulator symbol id to the platform symbol supplying its data. Connect adds or
    /// overwrites entries, and nothing in this class removes them.
    /// </summary>
    private readonly ConcurrentDictionary<string, Symbol> originalSymbols;

    protected override string VendorName => VENDOR_NAME;

    protected override bool RemoveTempFiles => removeTempFiles;

    public TradingSimulatorVendor() : base() => originalSymbols = new ConcurrentDictionary<string, Symbol>();

    /// <summary>
    /// Connect reads these three settings by the same names.
    /// </summary>
    public static VendorMetaData GetVendorMetaData()
    {
        return new VendorMetaData()
        {
            VendorName = VENDOR_NAME,
            GetConnectionParameters = () => new List<SettingItem>()
            {
                new SettingItemObject("SymbolParams", new List<SymbolAdditionalParametersParameters>()),
                new SettingItemObject("Symbols"),
                new SettingItemObject("SnapshotStream")
            }
        };
    }

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var connRes = base.Connect(connectRequestParameters);
        // A failed base connection is returned as-is, before any setting is applied.
        if (connRes.State != ConnectionState.ConnectionOpen)
            return connRes;

        var dataStreamSetting = connectRequestParameters.ConnectionSettings.GetItemByPath("SnapshotStream");
        var data = dataStreamSetting?.Value as SnapshotData;

        // The snapshot is reloaded only when the setting actually holds a SnapshotData.
        if (data is not null)
            dataSource.Reload(data);

        // Creates one fee calculator per entry, keyed by UniqueId.
        if (connectRequestParameters.ConnectionSettings.GetItemByPath("SymbolParams") is SettingItemObject
            {
                Value: IEnumerable<SymbolAdditionalParametersParameters>
                symbolParams
            })
        {
            foreach (var symbol in symbolParams)
            {
                CreateFeeCalculator(symbol.UniqueId, symbol.Fee);
            }
        }

        if (connectRequestParameters.ConnectionSettings.GetItemByName("Symbols") is SettingItemObject
            {
                Value: Dictionary<string, Symbol>
                originalSymbolsDict
            })
        {
            foreach (var pair in originalSymbolsDict)
            {
                // Indexer assignment lets a repeated key overwrite the earlier symbol, so the last
                // one wins.
                originalSymbols[pair.Key] = pair.Value;
            }
        }

        removeTempFiles = false;
        // Success is reported with a fresh result rather than with the base's connRes.
        return ConnectionResult.CreateSuccess("");
    }

    public override void Disconnect()
    {
        if (!removeTempFiles)
        {
            // Pending trade and order-history writes finish before account state is captured.
            tradesCache?.WaitSaveAllData(CancellationToken.None);
            ordersHistoryCache?.WaitSaveAllData(CancellationToken.None);

            try
            {
                // ToArray runs the generation once, so both OfType filters below see the same set
                // of messages.
                var lastMessages = AccountInfoCalculatorsCache.Values.SelectMany(x => x.GenerateNewAccountMsg())
                    .ToArray();

                var accountMsgs = lastMessages.OfType<MessageAccount>().ToList();
                foreach (var accountMessage in accountMsgs)
                {
                    foreach (var item in accountMessage.AccountAdditionalInfo)
                    {
                        // Saved accounts carry zero unrealized P/L.
                        if (item.Id == "unrealizedPl")
                            item.Value = 0.00;
                    }
                }

                var assetBalances = lastMessages.OfType<MessageCryptoAssetBalances>().ToList();
                foreach (var balance in assetBalances)
                {
                    // Reserved funds are released: total 100 with 30 reserved becomes 0 reserved
                    // and 100 available.
                    balance.ReservedBalance = 0.00;
                    balance.AvailableBalance = balance.TotalBalance;
                }

                var dataToSave = new SavedTradingSimulatorData(accountMsgs, assetBalances);
                Serializer.SerializeXML(Path.Combine(PathToTempFolder, ACCOUNT_INFO_CACHE_FILE_NAME),
                    new List<IXElementSerialization>() { dataToSave });
            }
            catch (Exception ex)
            {
                // A save failure is only logged, and base.Disconnect still runs afterwards.
                Core.Instance.Loggers.Log(ex, level: LoggingLevel.High);
            }
        }

        base.Disconnect();
    }

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
    {
        // Reads the file Disconnect wrote. If the file is absent or its first item is not this
        // type, the base result is returned unchanged.
        var cacheFilePath = Path.Combine(PathToTempFolder, ACCOUNT_INFO_CACHE_FILE_NAME);
        if (!File.Exists(cacheFilePath))
            return base.GetAccounts(token);

        double flLength = 0;
        var saveData = Serializer
                .DeserializeXML(cacheFilePath, ref flLength, _ => new SavedTradingSimulatorData())
                .FirstOrDefault() as SavedTradingSimulatorData;

        if (saveData == null)
            return base.GetAccounts(token);

        // The snapshot lists are refilled in place and then reloaded, so base.GetAccounts sees the
        // saved state. Balances are replaced only when their collection supports ICollection.
        var snapshotAccounts = dataSource.SnapshotData.AccountMessages as List<MessageAccount>;
        snapshotAccounts.Clear();
        snapshotAccounts.AddRange(saveData.AccountMessages);

        var snapshotBalances = dataSource.SnapshotData.AssetBalances as ICollection<MessageCryptoAssetBalances>;
        if (snapshotBalances is not null)
        {
            snapshotBalances.Clear();

            foreach (var balance in saveData.AssetBalances)
            {
                snapshotBalances.Add(balance);
            }
        }

        dataSource.Reload(dataSource.SnapshotData);

        return base.GetAccounts(token);
    }

    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellationToken)
    {
        return new HistoryMetadata()
        {
            UseHistoryLocalCache = false
        };
    }

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        if (requestParameters == null)
            return null;

        // Works on a copy so the caller's SessionsContainer stays set. An unknown symbol yields an
        // empty list, and only a null request yields null.
        var copyRequestParameters = requestParameters.Copy;
        if (!originalSymbols.TryGetValue(copyRequestParameters.SymbolId, out var originalSymbol))
        {
            return new List<IHistoryItem>();
        }

        copyRequestParameters.SessionsContainer = null;
        var historyData = originalSymbol.GetHistory(copyRequestParameters);
        return historyData.ToList();
    }

    public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
    {
        if (!originalSymbols.TryGetValue(requestParameters.SymbolId, out var originalSymbol))
        {
            return VendorVolumeAnalysisByPeriodResponse.CreateError("Could not find original symbol id");
        }

        // Multiplier 1 on ticks gives raw ticks, and 5 gives 5-tick bars. Any non-tick period uses
        // time aggregation. All three use the source symbol's history type.
        HistoryAggregation aggregation;
        if (requestParameters.Period.BasePeriod == BasePeriod.Tick)
        {
            if (requestParameters.Period.PeriodMultiplier == 1)
                aggregation = new HistoryAggregationTick(originalSymbol.HistoryType);
            else
                aggregation = new HistoryAggregationTickBars(requestParameters.Period.PeriodMultiplier,
                    originalSymbol.HistoryType);
        }
        else
        {
            aggregation = new HistoryAggregationTime(requestParameters.Period, originalSymbol.HistoryType);
        }

        var historyParameters = new HistoryRequestParameters()
        {
            Symbol = originalSymbol,
            Aggregation = aggregation,
            FromTime = requestParameters.FromTime,
            ToTime = requestParameters.ToTime,
            ForceReload = requestParameters.ForceReload
        };

        var historyData = originalSymbol.GetHistory(historyParameters);
        IList<VolumeAnalysisData> items;
        if (historyData.Count > 0)
        {
            using var history = historyData.CalculateVolumeProfile(new()
            {
                CalculatePriceLevels = requestParameters.CalculatePriceLevels,
                ForceReload = requestParameters.ForceReload
            });

            // Waits for the volume profile. On cancellation, loading is aborted and whatever data
            // is already attached is still collected, with bars lacking data dropped.
            history.Wait(requestParameters.CancellationToken);

            if (requestParameters.CancellationToken.IsCancellationRequested)
                history.AbortLoading();

            items = historyData.Select(x => x.VolumeAnalysisData).Where(x => x != null).ToList();
        }
        else
        {
            // Empty history still succeeds, reporting the requested interval with no items.
            items = new List<VolumeAnalysisData>();
        }

        return VendorVolumeAnalysisByPeriodResponse.CreateSuccess(items,
            new Interval<DateTime>(requestParameters.FromTime, requestParameters.ToTime));
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters orderRequest)
    {
        // Crypto accounts skip the check. Otherwise the order is refused when the symbol's
        // quote currency differs from the account currency, and a refusal
        // ticket is also pushed so the terminal shows the reason.
        if (orderRequest.Account is not CryptoAccount
            && orderRequest.Symbol.QuotingCurrency.CompareTo(orderRequest.Account.AccountCurrency) != 0)
        {
            var errorResult =
                TradingOperationResult.CreateError(orderRequest.RequestId, "Account is not allowed for selected symbol");
            // The refusal ticket lets the terminal show why the order failed.
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorResult.Message));
            return errorResult;
        }

        return base.PlaceOrder(orderRequest);
    }

    public override void SendCustomRequest(RequestParameters parameters)
    {
        // This request only sets the flag and is not passed to the base; it takes effect at the
        // next Disconnect.
        if (parameters is RequestParametersTradingSimulatorRemoveCache)
        {
            removeTempFiles = true;
            return;
        }

       base.SendCustomRequest(parameters);
    }

    protected override QuoteGeneratorFromExternalSource CreateQuoteGenerator(MessageSymbol cachedInst)
    {
        // Symbols with no entry in the map get no generator. Known ones push through this vendor's
        // PushNewMessageQuote and PushNewDom.
        if (!originalSymbols.TryGetValue(cachedInst.Id, out var symbol))
        {
            return null;
        }

        var quoteGenerator =
            new QuoteGeneratorFromSymbol(cachedInst, symbol, PushNewMessageQuote, PushNewDom);
        return quoteGenerator;
    }
}
