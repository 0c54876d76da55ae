using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using EmulatorBasedHelper;
using QuotesBuilders;
using SimulationEnvironmentControls.Models.History;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace SimulationEnvironmentControls.Models;

/// <summary>
/// One quote stream of a replayed symbol for MarketReplayUtils.CacheHistorySingleFile (absent from the repository;
/// written from that caller): it loads the symbol's history of the range from its connection, turns each step into
/// quotes (the part's bar converters and quote builders) stamped with the row's id, and hands them out in time order.
/// The merge asks it to fill its cache (UpdateCache; with a countdown it loads on a worker and signals when done).
/// </summary>
internal abstract class SymbolStreamReaderContext : IDisposable
{
    private readonly Symbol symbol;
    private readonly DateTime from;
    private readonly DateTime to;
    private readonly ConcurrentQueue<QuotesHolder> holders = new();
    private volatile bool loaded;
    private volatile bool loading;

    /// <summary>The replayed symbol as the replay serves it: the row's id, the real symbol's lots and ticks.</summary>
    protected readonly MessageSymbol MessageSymbol;
    protected readonly QuoteGenerationParametersBase Parameters;

    protected SymbolStreamReaderContext(string uniqueId, Symbol symbol, QuoteGenerationParametersBase parameters, DateTime from, DateTime to)
    {
        this.symbol = symbol;
        this.Parameters = parameters;
        this.from = from;
        this.to = to;
        this.MessageSymbol = ((IMessageBuilder<MessageSymbol>)symbol).BuildMessage();
        this.MessageSymbol.Id = uniqueId;
        if (this.MessageSymbol.VariableTickList == null || this.MessageSymbol.VariableTickList.Count == 0)
            this.MessageSymbol.VariableTickList = new List<VariableTick> { new(symbol.TickSize) };
    }

    public bool Finished => this.loaded && this.holders.IsEmpty;

    public bool NeedUpdateCache => !this.loaded && !this.loading;

    public bool NeedWaitCache => true;

    public DateTime NextTime => this.holders.TryPeek(out var holder) ? holder.QuoteTime : DateTime.MaxValue;

    public void UpdateCache(CountdownEvent countdownEvent)
    {
        this.loading = true;
        if (countdownEvent == null)
        {
            this.Load();
            return;
        }

        Task.Run(() =>
        {
            try
            {
                this.Load();
            }
            finally
            {
                countdownEvent.Signal();
            }
        });
    }

    public QuotesHolder GetHolder() => this.holders.TryDequeue(out var holder) ? holder : null;

    public void Dispose() => this.holders.Clear();

    /// <summary>The histories the stream is made from (read side by side, step by step).</summary>
    protected abstract HistoryType[] SourceHistoryTypes { get; }

    /// <summary>The quotes of one step (one item of each source history).</summary>
    protected abstract IEnumerable<QuotesHolder> Convert(IHistoryItem[] items);

    private void Load()
    {
        try
        {
            using var merged = new MergedHistory();
            foreach (var historyType in this.SourceHistoryTypes)
            {
                HistoryAggregation aggregation = this.Parameters.Period == Period.TICK1
                    ? new HistoryAggregationTick(historyType)
                    : new HistoryAggregationTime(this.Parameters.Period, historyType);
                var items = this.symbol.GetHistory(new HistoryRequestParameters
                {
                    Symbol = this.symbol,
                    SymbolId = this.symbol.Id,
                    Aggregation = aggregation,
                    FromTime = this.from,
                    ToTime = this.to,
                }).ToList();
                merged.Add(new HistoryItemsEnumerator(items.Where(i => i.TicksLeft >= this.from.Ticks && i.TicksLeft <= this.to.Ticks).OrderBy(i => i.TicksLeft).ToList()));
            }

            while (merged.MoveNext())
            {
                var step = merged.Current;
                if (step.Any(i => i == null))
                    continue;
                foreach (var holder in this.Convert(step).OrderBy(h => h.QuoteTime))
                    this.holders.Enqueue(holder);
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        finally
        {
            this.loaded = true;
        }
    }
}

/// <summary>The trades (last prices) of a replayed symbol: ticks as they are, bars by the bar schema.</summary>
internal sealed class LastSymbolStreamReaderContext : SymbolStreamReaderContext
{
    private readonly HistoryQuotesConverter barConverter;
    private readonly QuotesBuilder tickBuilder;

    public LastSymbolStreamReaderContext(string uniqueId, Symbol symbol, QuoteGenerationParameters parameters, DateTime from, DateTime to)
        : base(uniqueId, symbol, parameters, from, to)
    {
        this.tickBuilder = new LastQuotesBuilder(this.MessageSymbol);
        this.barConverter = parameters.ModellingSchema switch
        {
            ModellingSchema.Open => new OpenBarQuotesConverter(this.MessageSymbol),
            ModellingSchema.Close => new CloseBarQuotesConverter(this.MessageSymbol),
            ModellingSchema.EveryPrice => new EveryPriceBarQuotesConverter(this.MessageSymbol, parameters.EveryPriceInsideBarDirection, Math.Max(1, parameters.TickSizeStep)),
            _ => new OhlcBarQuotesConverter(this.MessageSymbol),
        };
    }

    protected override HistoryType[] SourceHistoryTypes => [HistoryType.Last];

    protected override IEnumerable<QuotesHolder> Convert(IHistoryItem[] items)
        => items[0] is HistoryItemBar ? this.barConverter.GetQuotes(items) : this.tickBuilder.Build(items);
}

/// <summary>The mark prices of a replayed symbol: marks as they are, a bar's close as its mark.</summary>
internal sealed class MarkSymbolStreamReaderContext : SymbolStreamReaderContext
{
    private readonly HistoryQuotesConverter barConverter;
    private readonly QuotesBuilder tickBuilder;

    public MarkSymbolStreamReaderContext(string uniqueId, Symbol symbol, QuoteGenerationParameters parameters, DateTime from, DateTime to)
        : base(uniqueId, symbol, parameters, from, to)
    {
        this.tickBuilder = new MarkQuotesBuilder(this.MessageSymbol);
        this.barConverter = new MarkBarQuotesConverter(this.MessageSymbol);
    }

    protected override HistoryType[] SourceHistoryTypes => [HistoryType.Mark];

    protected override IEnumerable<QuotesHolder> Convert(IHistoryItem[] items)
        => items[0] is HistoryItemBar ? this.barConverter.GetQuotes(items) : this.tickBuilder.Build(items);
}

/// <summary>
/// The books of a replayed symbol: bid/ask ticks become one level a side; bars of one price stream become books around
/// the bar's prices by the bar schema, the bid and ask kept the DOM parameters' offset apart; bid and ask bars read
/// side by side make one book of both.
/// </summary>
internal sealed class DomSymbolStreamReaderContext : SymbolStreamReaderContext
{
    private readonly QuoteGenerationParametersDom domParameters;
    private readonly QuotesBuilder barBuilder;
    private readonly double levelSize;

    public DomSymbolStreamReaderContext(string uniqueId, Symbol symbol, QuoteGenerationParametersDom parameters, DateTime from, DateTime to)
        : base(uniqueId, symbol, parameters, from, to)
    {
        this.domParameters = parameters;
        bool fixedVolume = parameters.DomLevelSizeType == DomLevelSizeType.ByPriceTickSize;
        this.levelSize = fixedVolume ? parameters.CustomDomLevelSize : symbol.MinLot;
        int offset = Math.Max(1, parameters.AskOffset + parameters.BidOffset);
        this.barBuilder = parameters.HistoryType == HistoryPlayerSourceType.BidAsk
            ? new BidAskBarsDomQuotesBuilder(this.MessageSymbol, fixedVolume, this.levelSize)
            : parameters.ModellingSchema switch
            {
                ModellingSchema.Open => new OpenDomQuotesBuilder(this.MessageSymbol, fixedVolume, this.levelSize, offset),
                ModellingSchema.Close => new CloseDomQuotesBuilder(this.MessageSymbol, fixedVolume, this.levelSize, offset),
                ModellingSchema.EveryPrice => new EveryPriceDomQuotesBuilder(this.MessageSymbol, fixedVolume, this.levelSize, offset, parameters.EveryPriceInsideBarDirection, Math.Max(1, parameters.TickSizeStep)),
                _ => new OhlcDomQuotesBuilder(this.MessageSymbol, fixedVolume, this.levelSize, offset),
            };
    }

    protected override HistoryType[] SourceHistoryTypes => this.domParameters.HistoryType switch
    {
        HistoryPlayerSourceType.Bid => [HistoryType.Bid],
        HistoryPlayerSourceType.Ask => [HistoryType.Ask],
        HistoryPlayerSourceType.Midpoint => [HistoryType.Midpoint],
        HistoryPlayerSourceType.Last => [HistoryType.Last],
        HistoryPlayerSourceType.Mark => [HistoryType.Mark],
        HistoryPlayerSourceType.BidAsk when this.Parameters.Period != Period.TICK1 => [HistoryType.Bid, HistoryType.Ask],
        _ => [HistoryType.BidAsk],
    };

    protected override IEnumerable<QuotesHolder> Convert(IHistoryItem[] items)
    {
        if (items[0] is HistoryItemBar)
            return this.barBuilder.Build(items);

        double tick = this.MessageSymbol.TickSize;
        (double bid, double ask, DateTime time) = items[0] switch
        {
            HistoryItemTick t => (t.Bid, t.Ask, t.TimeLeft),
            HistoryItemLast l => (l.Price - tick * Math.Max(0, this.domParameters.BidOffset), l.Price + tick * Math.Max(1, this.domParameters.AskOffset), l.TimeLeft),
            _ => (double.NaN, double.NaN, default),
        };
        if (double.IsNaN(bid) || double.IsNaN(ask))
            return Array.Empty<QuotesHolder>();

        return new[]
        {
            new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = this.MessageSymbol.Id,
                    QuoteTime = time,
                    Bids = new List<PriceLevelItem> { new() { Id = "b", Price = bid, Size = this.levelSize } },
                    Asks = new List<PriceLevelItem> { new() { Id = "a", Price = ask, Size = this.levelSize } },
                }
            }
        };
    }
}
