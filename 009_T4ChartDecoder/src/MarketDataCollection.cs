/*
 * Holds decoded market data records grouped by concrete type, one list per type. Handlers add
 * records through AddRecord, which dispatches on the runtime type. Readers use the per-type views,
 * the total count, or GetAllChronological, which merges every list into one time-ordered sequence.
 * The lists only grow; nothing here removes records.
 */
namespace T4ChartDecoder;

public sealed class MarketDataCollection
{
    private readonly List<Trade> _trades;
    private readonly List<Bar> _bars;
    private readonly List<Quote> _quotes;
    private readonly List<ModeChange> _modeChanges;
    private readonly List<Settlement> _settlements;
    private readonly List<OpenInterest> _openInterests;
    private readonly List<VWAP> _vwaps;
    private readonly List<RFQ> _rfqs;
    private readonly List<MarketDefinition> _marketDefinitions;

    public MarketDataCollection()
    {
        _trades = [];
        _bars = [];
        _quotes = [];
        _modeChanges = [];
        _settlements = [];
        _openInterests = [];
        _vwaps = [];
        _rfqs = [];
        _marketDefinitions = [];
    }

    /// <summary>
    /// These views return the backing lists themselves, so records added later appear in them
    /// without calling the property again.
    /// </summary>
    public IReadOnlyList<Trade> Trades => _trades;
    public IReadOnlyList<Bar> Bars => _bars;
    public IReadOnlyList<Quote> Quotes => _quotes;
    public IReadOnlyList<ModeChange> ModeChanges => _modeChanges;
    public IReadOnlyList<Settlement> Settlements => _settlements;
    public IReadOnlyList<OpenInterest> OpenInterests => _openInterests;
    public IReadOnlyList<VWAP> VWAPs => _vwaps;
    public IReadOnlyList<RFQ> RFQs => _rfqs;
    public IReadOnlyList<MarketDefinition> MarketDefinitions => _marketDefinitions;

    public IEnumerable<IMarketDataRecord> GetAllChronological()
    {
        List<IMarketDataRecord> all = [];
        all.AddRange(_trades);
        all.AddRange(_bars);
        all.AddRange(_quotes);
        all.AddRange(_modeChanges);
        all.AddRange(_settlements);
        all.AddRange(_openInterests);
        all.AddRange(_vwaps);
        all.AddRange(_rfqs);
        all.AddRange(_marketDefinitions);
        // The list is built when the method is called, so later additions are not seen. OrderBy is
        // stable, so records with equal timestamps stay grouped by type in the order added above,
        // trades first, and keep insertion order within each type.
        return all.OrderBy(r => r.Timestamp);
    }

    public int TotalRecordCount =>
        _trades.Count + _bars.Count + _quotes.Count + _modeChanges.Count +
        _settlements.Count + _openInterests.Count + _vwaps.Count + _rfqs.Count + _marketDefinitions.Count;

    internal void AddRecord(IMarketDataRecord record)
    {
        // Records of any other type, or null, match no case and are dropped without error.
        switch (record)
        {
            case Trade t: _trades.Add(t); break;
            case Bar b: _bars.Add(b); break;
            case Quote q: _quotes.Add(q); break;
            case ModeChange mc: _modeChanges.Add(mc); break;
            case Settlement s: _settlements.Add(s); break;
            case OpenInterest oi: _openInterests.Add(oi); break;
            case VWAP v: _vwaps.Add(v); break;
            case RFQ r: _rfqs.Add(r); break;
            case MarketDefinition md: _marketDefinitions.Add(md); break;
        }
    }
}
