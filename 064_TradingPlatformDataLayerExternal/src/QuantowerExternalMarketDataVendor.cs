/*
 * Wraps an inner ZalteVik connection as an IExternalMarketDataVendor, translating local symbol ids
 * to gateway ids on requests and gateway ids back to local ids on incoming trades. Connect must
 * run first: it writes the server URL and provided-data value into the settings of the registered
 * vendor with the matching name, connects, and caches the gateway symbol list. The other calls
 * resolve ids against that cache through TryConvertSymbolId, which also records each resolved
 * pair. Only trades for symbols resolved this way are forwarded, with per-symbol times forced to
 * increase strictly.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using HistoryGateway.Client.Models;
using ZalteVik;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.DataLayer.ExternalMarketDataVendor;

internal sealed class QuantowerExternalMarketDataVendor : IExternalMarketDataVendor
{
    /// <summary>
    /// Stays null until Connect runs, so id lookups fail and requests return early until then;
    /// Disconnect does not reset it.
    /// </summary>
    private ZalteVik.ZalteVik zalteVik;
    private readonly string serverUrl;
    private readonly Predicate<QInstrument> instrumentsFilter;
    private readonly Predicate<string> allowCalculateQuoteAssetVolumePredicate;
    private readonly QClientProvidedData providedData;
    /// <summary>
    /// Filled once at the end of a successful Connect and searched linearly by TryGetMessageSymbol;
    /// while it is null no symbol resolves.
    /// </summary>
    private IList<MessageSymbol> quantowerSymbolsCache;
    /// <summary>
    /// Written only by TryConvertSymbolId and never pruned, so any symbol that was ever resolved
    /// keeps having its trades forwarded.
    /// </summary>
    private readonly Dictionary<string, string> originSymbolIdCache; ///>>> key: quantowerSymbolId, value: originSymbolId
    /// <summary>
    /// Keyed by the local id and holding the last time already emitted, which is not always the
    /// trade's own time.
    /// </summary>
    private readonly Dictionary<string, DateTime> lastTradeTimeCache; ///>>> key: symbolId, value: last trade time

    /// <summary>
    /// Only stores the arguments and creates empty caches; nothing connects until Connect.
    /// </summary>
    public QuantowerExternalMarketDataVendor(string serverUrl, Predicate<QInstrument> instrumentsFilter,
        Predicate<string> allowCalculateQuoteAssetVolumePredicate,
        QClientProvidedData providedData = (QClientProvidedData)27)
    {
        this.serverUrl = serverUrl;
        this.instrumentsFilter = instrumentsFilter;
        this.allowCalculateQuoteAssetVolumePredicate = allowCalculateQuoteAssetVolumePredicate;
        this.providedData = providedData;
        originSymbolIdCache = new Dictionary<string, string>();
        lastTradeTimeCache = new Dictionary<string, DateTime>();
    }

    public ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var cancellationToken = connectRequestParameters.CancellationToken;
        const string serverSettingPath1 = "AdditionalParametersGroup";
        const string serverSettingPath2 = "Gateway endpoint";
        const string providedDataSettingPath2 = "providedData";
        // Takes the first registered vendor with this name; its ConnectionParameters receive the
        // two values below and are passed to the new connection.
        var zalteVikInfo = Core.Instance.Vendors.Vendors.FirstOrDefault(v => v.MetaData.VendorName == "Quantower");
        if (zalteVikInfo == null)
            return ConnectionResult.CreateFail($"{nameof(QuantowerExternalMarketDataVendor)}: Can't find Zaltevik", null);

        var vendorSettings = zalteVikInfo.ConnectionParameters;
        var setting = vendorSettings.GetItemByPath(serverSettingPath1, serverSettingPath2);
        if (setting == null)
            return ConnectionResult.CreateFail($"{nameof(QuantowerExternalMarketDataVendor)}: Can't find gateway settings", null);

        setting.Value = this.serverUrl;

        setting = vendorSettings.GetItemByPath(serverSettingPath1, providedDataSettingPath2);
        if (setting == null)
            return ConnectionResult.CreateFail($"{nameof(QuantowerExternalMarketDataVendor)}: Can't find provided data settings", null);

        // The enum goes into the setting as its integer value.
        setting.Value = (int)this.providedData;

        zalteVik = new ZalteVik.ZalteVik
        {
            InstrumentsFilter = this.instrumentsFilter
        };

        // Disconnect detaches this same handler.
        zalteVik.NewMessage += ZalteVikOnNewMessage;
        var connectResult = zalteVik.Connect(new ConnectRequestParameters(vendorSettings) { CancellationToken = cancellationToken });
        if (connectResult.State != ConnectionState.Success)
            return connectResult;

        // Checked only after the inner connection succeeded, so a cancelled result skips the
        // symbol fetch and leaves the cache null.
        if (cancellationToken.IsCancellationRequested)
            return ConnectionResult.CreateCancelled();

        quantowerSymbolsCache = zalteVik.GetSymbols(cancellationToken);

        return ConnectionResult.CreateSuccess();
    }

    public void Disconnect()
    {
        if (zalteVik != null)
        {
            zalteVik.NewMessage -= ZalteVikOnNewMessage;
            zalteVik.Disconnect();
        }
    }

    /// <summary>
    /// Returns empty metadata when not connected.
    /// </summary>
    public HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) =>
        zalteVik?.GetHistoryMetadata(cancelationToken) ?? new HistoryMetadata();

    public IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        // An unresolved symbol yields an empty list, and because this return is outside the try,
        // no log lines are written.
        if (!TryConvertSymbolId(requestParameters.SymbolId, out var quantowerSymbolId))
            return new List<IHistoryItem>();

        try
        {
            Core.Instance.Loggers.Log($"{nameof(QuantowerExternalMarketDataVendor)}.{nameof(LoadHistory)}: start downloading ticks" +
                    $"(InstrumentID: {quantowerSymbolId}, From: {requestParameters.FromTime}, To: {requestParameters.ToTime})...",
                TradingPlatform.BusinessLayer.LoggingLevel.System);
            var sw = Stopwatch.StartNew();

            // The request is rebuilt from the caller's parameters with only SymbolId swapped for
            // the gateway id.
            var result = zalteVik.LoadHistory(new HistoryRequestParameters(requestParameters) { SymbolId = quantowerSymbolId });

            Core.Instance.Loggers.Log($"{nameof(QuantowerExternalMarketDataVendor)}.{nameof(LoadHistory)}: downloading ticks finished: " +
                    $"Count: {result.Count}, Elapsed Time: {sw.ElapsedMilliseconds}ms",
                TradingPlatform.BusinessLayer.LoggingLevel.System);

            // Quote-asset volume is computed only for tick aggregation, and only for items that
            // are a HistoryItemLast. The predicate gets the local id, not the
            // gateway id.
            if (requestParameters.Aggregation is HistoryAggregationTick && allowCalculateQuoteAssetVolumePredicate?.Invoke(requestParameters.SymbolId) == true)
            {
                // For example, Price 2.5 and Volume 4 give QuoteAssetVolume 10; other item types
                // in the result are left as they are.
                foreach (var historyItemLast in result.OfType<HistoryItemLast>())
                    historyItemLast.QuoteAssetVolume = historyItemLast.Price * historyItemLast.Volume;
            }

            return result;
        }
        catch (Exception ex)
        {
            // Any failure is logged and turned into an empty list; the finally block still logs
            // the finish.
            Core.Instance.Loggers.Log(ex);
            return new List<IHistoryItem>();
        }
        finally
        {
            Core.Instance.Loggers.Log($"{nameof(QuantowerExternalMarketDataVendor)}.{nameof(LoadHistory)}: finish",
                TradingPlatform.BusinessLayer.LoggingLevel.System);
        }
    }

    public VolumeAnalysisMetadata GetVolumeAnalysisMetadata() =>
        zalteVik?.GetVolumeAnalysisMetadata() ?? new VolumeAnalysisMetadata();

    /// <summary>
    /// Unlike LoadHistory, an unresolved symbol is reported as an error response rather than an
    /// empty result.
    /// </summary>
    public VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
    {
        if (!TryConvertSymbolId(requestParameters.SymbolId, out var quantowerSymbolId))
            return VendorVolumeAnalysisByPeriodResponse.CreateError("Can't find original symbol id for " + requestParameters.SymbolId);

        // SymbolId is set on the value returned by Copy, not on requestParameters.
        var newRequestParameters = requestParameters.Copy;
        newRequestParameters.SymbolId = quantowerSymbolId;

        return zalteVik.LoadVolumeAnalysis(newRequestParameters);
    }

    public event EventHandler<VendorEventArgs> NewMessage;

    public bool TryGetMessageSymbol(string symbolId, out MessageSymbol messageSymbol)
    {
        // Matches on the string form of each symbol's "LocalId" info entry and takes the first
        // hit; symbols without that entry never match.
        messageSymbol = quantowerSymbolsCache?.FirstOrDefault(m => m.SymbolAdditionalInfo.FirstOrDefault(i => i.Id == "LocalId")?.Value?.ToString() == symbolId);
        return messageSymbol != null;
    }

    public void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        // Subscribing an unknown symbol throws, while UnSubscribeSymbol ignores one silently.
        if (!TryConvertSymbolId(parameters.SymbolId, out var quantowerSymbolId))
            throw new Exception($"Can't subscribe {parameters.SymbolId} because it was not found by external server.");

        zalteVik.SubscribeSymbol(new SubscribeQuotesParameters(quantowerSymbolId, parameters.SubscribeType));
    }

    public void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!TryConvertSymbolId(parameters.SymbolId, out var quantowerSymbolId))
            return;

        zalteVik.UnSubscribeSymbol(new SubscribeQuotesParameters(quantowerSymbolId, parameters.SubscribeType));
    }

    private bool TryConvertSymbolId(string originSymbolId, out string quantowerSymbolId)
    {
        quantowerSymbolId = null;
        if (zalteVik == null || !TryGetMessageSymbol(originSymbolId, out var messageSymbol))
            return false;

        quantowerSymbolId = messageSymbol.Id;
        // This side effect is what lets ZalteVikOnNewMessage map incoming trades back, so trades
        // flow only for symbols passed through a lookup. If two local ids resolve to one gateway
        // id, the later call wins.
        originSymbolIdCache[quantowerSymbolId] = originSymbolId;

        return true;
    }

    private void ZalteVikOnNewMessage(object sender, VendorEventArgs e)
    {
        // Only trade messages are forwarded; every other message type is dropped.
        if (e.Message is not Last last)
            return;

        if (!originSymbolIdCache.TryGetValue(last.SymbolId, out var originSymbolId))
            return;

        var time = last.Time;
        // Keeps emitted times strictly increasing per symbol: if the last emitted time was
        // 10:00:00.0000000 and a trade arrives at that time or earlier, it is stamped
        // 10:00:00.0000001, one tick later.
        if (lastTradeTimeCache.TryGetValue(originSymbolId, out var lastTradeTime) && time <= lastTradeTime)
            time = lastTradeTime.AddTicks(1);

        lastTradeTimeCache[originSymbolId] = time;

        // The rebuilt trade carries the local id and adjusted time and copies the other listed
        // fields from the original.
        var convertedLast = new Last(originSymbolId, last.Price, last.Size, time)
        {
            Buyer = last.Buyer,
            Seller = last.Seller,
            AggressorFlag = last.AggressorFlag,
            OpenInterest = last.OpenInterest,
            TradeId = last.TradeId
        };

        // Uses Size here, where LoadHistory uses Volume; for example, price 3 and size 2 give 6.
        if (allowCalculateQuoteAssetVolumePredicate?.Invoke(originSymbolId) == true)
            convertedLast.QuoteAssetVolume = last.Price * last.Size;

        // Re-raised with the original sender and vendor key.
        NewMessage?.InvokeSafely(sender,
            new VendorEventArgs(e.VendorKey, convertedLast));
    }
}
