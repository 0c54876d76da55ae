// 016: the program's own historical-data vendor, whose class the part does not ship (only its helpers). Written from
// its callers (064 creates it with InstrumentsFilter, connects it with the registered vendor's settings, lists its
// symbols and loads ticks and volume analysis through it) and the part's loaders: it serves the history cache server
// at the "Gateway endpoint" setting. The server's instruments are its master file "instruments" (a Brotli CSV of
// InstrumentFromMasterFileItem rows); ticks and volume analysis come from its day files.
using System.Globalization;
using System.IO.Compression;
using CsvHelper;
using CsvHelper.Configuration;
using HistoryGateway.Client.Business.Http;
using HistoryGateway.Client.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using ZalteVik.Misc;

namespace ZalteVik;

public class ZalteVik : Vendor
{
    private QCacheClient client;
    private TradesFilesLoader tradesLoader;
    private VolumeAnalysisFilesLoader volumeAnalysisLoader;
    private IList<MessageSymbol> symbols = new List<MessageSymbol>();

    /// <summary>Which of the server's instruments the client wants.</summary>
    public Predicate<QInstrument> InstrumentsFilter { get; set; }

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = Texts.ExternalVendorMetadataTitle(),
        GetConnectionParameters = () => new List<SettingItem>
        {
            new SettingItemGroup(Texts.SettingsCategoryGeneral(), new List<SettingItem>
            {
                new SettingItemString(Texts.SettingsLabelVendorKey(), string.Empty),
                new SettingItemInteger(Texts.SettingsLabelDataProvidedType(), (int)QClientProvidedData.All)
            }),
            new SettingItemGroup("AdditionalParametersGroup", new List<SettingItem> { new SettingItemString("Gateway endpoint", string.Empty) })
        }
    };

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var token = connectRequestParameters.CancellationToken;
        this.client = new QCacheClient(connectRequestParameters.ConnectionSettings.GetValueOrDefault(string.Empty, "AdditionalParametersGroup", "Gateway endpoint"));
        var file = this.client.DownloadFile("instruments", out var error, token);
        if (file == null)
            return ConnectionResult.CreateFail(error, null);

        var config = new CsvConfiguration(CultureInfo.InvariantCulture) { HeaderValidated = null, MissingFieldFound = null };
        using (var csv = new CsvReader(new StreamReader(new BrotliStream(file, CompressionMode.Decompress)), config))
            this.symbols = csv.GetRecords<InstrumentFromMasterFileItem>()
                .Where(i => this.InstrumentsFilter?.Invoke(new QInstrument { FeedName = i.FeedName }) ?? true)
                .Select(i => new MessageSymbol(i.Id)
                {
                    Name = i.Name,
                    Description = i.Description,
                    ExchangeId = i.ExchangeId,
                    // the exchange's own id of the instrument, by which the exchange vendors find it (064)
                    SymbolAdditionalInfo = new List<AdditionalInfoItem> { new() { Id = Texts.ExternalVendorNativeSymbolId(), Value = i.LocalId } }
                })
                .ToList();

        this.tradesLoader = TradesFilesLoader.Factory.CreateLoader(this.client);
        this.volumeAnalysisLoader = VolumeAnalysisFilesLoader.Factory.CreateLoader(this.client);
        return ConnectionResult.CreateSuccess();
    }

    public override void Disconnect()
    {
        if (this.tradesLoader != null)
        {
            TradesFilesLoader.Factory.RemoveLoader(this.client.BaseEndpoint);
            VolumeAnalysisFilesLoader.Factory.RemoveLoader(this.client.BaseEndpoint);
            this.tradesLoader = null;
        }

        base.Disconnect();
    }

    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => this.symbols;

    /// <summary>Ticks (the server's trades day files) of the interval; other aggregations are not served.</summary>
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        if (requestParameters.Aggregation is not HistoryAggregationTick || this.tradesLoader == null)
            return new List<IHistoryItem>();

        return this.tradesLoader.LoadTradesFromFiles(requestParameters.SymbolId, requestParameters.Interval, requestParameters.ForceReload,
            requestParameters.CancellationToken)?.History ?? new List<IHistoryItem>();
    }

    public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
    {
        var result = this.volumeAnalysisLoader?.LoadVolumeAnalysisFromFiles(requestParameters.SymbolId, new Interval<DateTime>(requestParameters.FromTime, requestParameters.ToTime),
            requestParameters.Period, requestParameters.CalculatePriceLevels, requestParameters.ForceReload, requestParameters.CancellationToken);
        return result == null
            ? VendorVolumeAnalysisByPeriodResponse.CreateError(Texts.VolumeAnalysisNotAvailable() + requestParameters.SymbolId)
            : VendorVolumeAnalysisByPeriodResponse.CreateSuccess(result.VolumeAnalysis, result.Interval);
    }
}

/// <summary>
/// The vendor's texts. Their table is not in the repository: each returns a marker made from its name. The vendor's
/// name, its setting names and the id of the native-symbol info are the texts 064 finds them by (same names there).
/// </summary>
internal static class Texts
{
    internal static string ExternalVendorMetadataTitle() => "{ExternalVendorMetadataTitle}";
    internal static string ExternalVendorNativeSymbolId() => "{ExternalVendorNativeSymbolId}";
    internal static string SettingsCategoryGeneral() => "{SettingsCategoryGeneral}";
    internal static string SettingsLabelDataProvidedType() => "{SettingsLabelDataProvidedType}";
    internal static string SettingsLabelVendorKey() => "{SettingsLabelVendorKey}";
    internal static string VolumeAnalysisNotAvailable() => "{VolumeAnalysisNotAvailable}";
}
