namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private TradingProtection tradingProtection;
    private MailUtils mailUtils;
    private RiskManager riskManager;
    private SymbolListManager symbolListManager;
    private readonly List<Synthetic> synthetics = new();
    private readonly List<HistoricalSymbol> historicalSymbols = new();

    public TradingProtection TradingProtection => this.tradingProtection ??= new TradingProtection();

    public MailUtils MailUtils => this.mailUtils ??= new MailUtils();

    public RiskManager RiskManager => this.riskManager ??= new RiskManager();

    public SymbolListManager SymbolListManager => this.symbolListManager ??= new SymbolListManager(this);

    /// <summary>The user's synthetic symbols (a copy).</summary>
    public List<Synthetic> Synthetics
    {
        get
        {
            lock (this.synthetics)
                return this.synthetics.ToList();
        }
    }

    /// <summary>Adds a synthetic, or takes the new one in place of the one of the same id (raising Added, or Updated
    /// where this one is already held).</summary>
    public void AddSynthetic(Synthetic synthetic)
    {
        if (synthetic == null)
            return;
        bool added;
        lock (this.synthetics)
        {
            added = !this.synthetics.Contains(synthetic);
            this.synthetics.RemoveAll(s => s.Id == synthetic.Id);
            this.synthetics.Add(synthetic);
        }
        if (added)
            this.SyntheticAdded?.Invoke(synthetic);
        else
            this.SyntheticUpdated?.Invoke(synthetic);
    }

    /// <summary>The user's historical symbols (a copy).</summary>
    public List<HistoricalSymbol> HistoricalSymbols
    {
        get
        {
            lock (this.historicalSymbols)
                return this.historicalSymbols.ToList();
        }
    }

    public event Action<HistoricalSymbol> HistoricalSymbolAdded;
    public event Action<HistoricalSymbol> HistoricalSymbolRemoved;
    public event Action<HistoricalSymbol> HistoricalSymbolUpdated;

    /// <summary>Adds a historical symbol (raising Added), or raises Updated where it is already held.</summary>
    public void AddHistoricalSymbol(HistoricalSymbol symbol)
    {
        if (symbol == null)
            return;
        bool added;
        lock (this.historicalSymbols)
        {
            added = !this.historicalSymbols.Contains(symbol);
            if (added)
                this.historicalSymbols.Add(symbol);
        }
        if (added)
            this.HistoricalSymbolAdded?.Invoke(symbol);
        else
            this.HistoricalSymbolUpdated?.Invoke(symbol);
    }

    public void RemoveHistoricalSymbol(HistoricalSymbol symbol)
    {
        bool removed;
        lock (this.historicalSymbols)
            removed = this.historicalSymbols.Remove(symbol);
        if (removed)
            this.HistoricalSymbolRemoved?.Invoke(symbol);
    }

    /// <summary>Adds a new list of that name and symbols.</summary>
    public SymbolList AddSymbolList(string name, IEnumerable<Symbol> symbols)
    {
        var list = new SymbolList(name, symbols);
        this.AddSymbolList(list);
        return list;
    }
}
