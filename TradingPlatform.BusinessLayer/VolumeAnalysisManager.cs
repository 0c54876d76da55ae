using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;
using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

namespace TradingPlatform.BusinessLayer;

/// <summary>Volume analysis calculations: of a loaded history (bar by bar) or of one range of a symbol's trades.</summary>
public sealed class VolumeAnalysisManager
{
    private readonly ConcurrentDictionary<string, IVolumeAnalysisLocalStorage> storages = new();

    /// <summary>
    /// The local storage a connection's calculated volume analysis is kept in (a file in the program's volume analysis
    /// cache folder): the one a part of the program provides, as for history, orders history and trades; null where none does.
    /// </summary>
    internal IVolumeAnalysisLocalStorage GetStorage(Symbol symbol) => this.storages.GetOrAdd(symbol.ConnectionId ?? string.Empty, connectionId =>
    {
        var storage = LocalStorageFactory.Create<IVolumeAnalysisLocalStorage>(() => null);
        if (storage != null)
        {
            Directory.CreateDirectory(Const.VOLUME_ANALYSIS_PATH);
            storage.Connect(Path.Combine(Const.VOLUME_ANALYSIS_PATH, connectionId + ".db"));
        }
        return storage;
    });

    /// <summary>Calculates each bar of the history; the history keeps the progress (HistoricalData.VolumeAnalysisCalculationProgress).</summary>
    public IVolumeAnalysisCalculationProgress CalculateProfile(HistoricalData history, VolumeAnalysisCalculationParameters parameters)
        => history.CalculateVolumeProfile(parameters);

    /// <summary>Adds up the symbol's trades in [From, To] into one result, its price levels told as they fill.</summary>
    public IVolumeAnalysisCalculationTask CalculateProfile(VolumeAnalysisCalculationRequest request)
    {
        var task = new VolumeAnalysisRangeTask(request);
        task.Start();
        return task;
    }

    private sealed class VolumeAnalysisRangeTask : IVolumeAnalysisCalculationTask
    {
        private readonly VolumeAnalysisCalculationRequest request;
        private readonly VolumeAnalysisCalculationProgress progress;

        public VolumeAnalysisData Result { get; }

        public IVolumeAnalysisCalculationProgress Progress => this.progress;

        public VolumeAnalysisRangeTask(VolumeAnalysisCalculationRequest request)
        {
            this.request = request;
            this.progress = new VolumeAnalysisCalculationProgress { CalculationParameters = request };
            this.Result = new VolumeAnalysisData
            {
                TimeLeft = request.From,
                Total = new VolumeAnalysisItem(),
                PriceLevels = new Dictionary<double, VolumeAnalysisItem>()
            };
        }

        public void Start()
        {
            var symbol = this.request.Symbol;
            if (symbol == null)
                return;

            this.progress.Start(token =>
            {
                var trades = symbol.GetHistory(new HistoryRequestParameters
                {
                    Aggregation = new HistoryAggregationTick(HistoryType.Last),
                    FromTime = this.request.From,
                    ToTime = this.request.To,
                    ForceReload = this.request.ForceReload,
                    CancellationToken = token
                }).OfType<HistoryItemLast>().OrderBy(t => t.TicksLeft).ToList();

                var accumulator = new VolumeAnalysisAccumulator(this.request, symbol);
                int done = 0;
                foreach (var trade in trades)
                {
                    this.progress.ReportPercent(done++ * 100 / trades.Count);
                    if (token.IsCancellationRequested)
                        break;
                    if (trade.TimeLeft < this.request.From || trade.TimeLeft > this.request.To || !accumulator.Accepts(trade))
                        continue;

                    var side = accumulator.Side(trade);
                    VolumeAnalysisItem level = null;
                    double price = accumulator.LevelPrice(trade.Price);
                    lock (this.Result)
                    {
                        HistoricalData.Add(this.Result.Total, trade, side);
                        if (this.request.FilteredVolume > 0)
                            this.Result.Total.AddFiltered(trade, side);
                        if (this.request.CalculatePriceLevels)
                        {
                            if (!this.Result.PriceLevels.TryGetValue(price, out level))
                                this.Result.PriceLevels[price] = level = new VolumeAnalysisItem();
                            HistoricalData.Add(level, trade, side);
                            if (this.request.FilteredVolume > 0)
                                level.AddFiltered(trade, side);
                        }
                    }

                    if (level != null)
                        this.Result.OnItemUpdated(price, level);
                }
            });
        }

        public void Dispose() => this.progress.Dispose();
    }
}
