using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The synthetic as a symbol: its legs (SyntheticItem), group and renaming. Each leg's part is coefficient × trade
/// ratio × the leg's price; the price modifier joins the parts (Addition: their sum, Multiplication: their product).
/// A leg of negative part gives its ask to the synthetic's bid and its bid to its ask. The synthetic listens to its
/// legs' quotes, trades and marks, and makes its own when every leg has a price.
/// </summary>
public partial class Synthetic
{
    private const string ForceTicksKey = "ForceUseTicksForHistory";
    private const string GroupKey = "Group";
    private const string LegsKey = "Legs";
    private const string LegKey = "Leg";
    private const string LegSymbolKey = "SymbolId";
    private const string LegConnectionKey = "ConnectionId";
    private const string CoefficientKey = "Coefficient";
    private const string TradeRatioKey = "TradeRatio";

    private readonly object legsLocker = new();
    private List<SyntheticItem> items = new();

    public Synthetic(string name)
        : this(name, SyntheticPriceModifierType.Addition)
    { }

    /// <summary>A new synthetic of that name with the source's legs (cloned), modifier and history option.</summary>
    public Synthetic(string name, Synthetic source)
        : this(name, source?.PriceModifierType ?? SyntheticPriceModifierType.Addition)
    {
        if (source == null)
            return;
        this.ForceUseTicksForHistory = source.ForceUseTicksForHistory;
        this.Reinitialize(source.Items.Select(i => (SyntheticItem)i.Clone()).ToList());
    }

    private static MessageSymbol NewMessage(string name) => new(Guid.NewGuid().ToString("N"))
    {
        Name = name,
        Description = name,
        SymbolType = SymbolType.Synthetic,
    };

    public bool ForceUseTicksForHistory { get; set; }

    public SyntheticGroup Group { get; private set; }

    /// <summary>The legs (a copy).</summary>
    public List<SyntheticItem> Items
    {
        get
        {
            lock (this.legsLocker)
                return this.items.ToList();
        }
    }

    /// <summary>The connections of the legs' symbols, each once.</summary>
    public string[] LegsConnectionsIds => this.Items.Select(i => i.Symbol?.ConnectionId).Where(id => id != null).Distinct().ToArray();

    /// <summary>A synthetic depends on its legs' connections.</summary>
    public new ConnectionDependency GetConnectionStateDependency() => new()
    {
        Behavior = ConnectionDependencyBehavior.NonNull,
        DependentConnectionsIds = this.LegsConnectionsIds,
    };

    /// <summary>Takes these legs in place of the current ones (listening to the new legs' symbols only) and
    /// recomputes its prices.</summary>
    public void Reinitialize(List<SyntheticItem> newItems)
    {
        List<SyntheticItem> old;
        lock (this.legsLocker)
        {
            old = this.items;
            this.items = (newItems ?? new List<SyntheticItem>()).ToList();
        }
        foreach (var symbol in old.Select(i => i.Symbol).Where(s => s != null).Distinct())
            this.StopListening(symbol);
        foreach (var symbol in this.Items.Select(i => i.Symbol).Where(s => s != null).Distinct())
            this.Listen(symbol);
        this.Recalculate(DateTime.UtcNow);
        Core.Instance.OnSyntheticChanged(this);
    }

    public void Rename(string name)
    {
        if (string.IsNullOrEmpty(name) || name == this.Name)
            return;
        this.Name = name;
        this.Description = name;
        Core.Instance.OnSyntheticChanged(this);
    }

    /// <summary>Puts the synthetic in the group of that name (none for an empty name).</summary>
    public void RenameGroup(string groupName)
    {
        if (groupName == this.Group?.GroupName || (string.IsNullOrEmpty(groupName) && this.Group == null))
            return;
        this.Group = string.IsNullOrEmpty(groupName) ? null : new SyntheticGroup(groupName);
        Core.Instance.OnSyntheticChanged(this);
    }

    /// <summary>Stops listening to the legs (the synthetic is removed).</summary>
    internal void Release()
    {
        foreach (var symbol in this.Items.Select(i => i.Symbol).Where(s => s != null).Distinct())
            this.StopListening(symbol);
    }

    private void Listen(Symbol symbol)
    {
        symbol.NewQuote += this.Leg_NewQuote;
        symbol.NewLast += this.Leg_NewLast;
        symbol.NewMark += this.Leg_NewMark;
    }

    private void StopListening(Symbol symbol)
    {
        symbol.NewQuote -= this.Leg_NewQuote;
        symbol.NewLast -= this.Leg_NewLast;
        symbol.NewMark -= this.Leg_NewMark;
    }

    private void Leg_NewQuote(Symbol symbol, Quote quote) => this.RecalculateQuote(quote.Time);

    private void Leg_NewLast(Symbol symbol, Last last) => this.RecalculateLast(last.Time);

    private void Leg_NewMark(Symbol symbol, Mark mark) => this.RecalculateMark(mark.Time);

    private void Recalculate(DateTime time)
    {
        this.RecalculateQuote(time);
        this.RecalculateLast(time);
        this.RecalculateMark(time);
    }

    private void RecalculateQuote(DateTime time)
    {
        double bid = this.Combine(i => i.Weight >= 0 ? i.Symbol.Bid : i.Symbol.Ask);
        double ask = this.Combine(i => i.Weight >= 0 ? i.Symbol.Ask : i.Symbol.Bid);
        if (!double.IsNaN(bid) && !double.IsNaN(ask))
            this.OnMessageQuote(new Quote(this.Id, bid, double.NaN, ask, double.NaN, time));
    }

    private void RecalculateLast(DateTime time)
    {
        double last = this.Combine(i => i.Symbol.Last);
        if (!double.IsNaN(last))
            this.OnMessageQuote(new Last(this.Id, last, double.NaN, time));
    }

    private void RecalculateMark(DateTime time)
    {
        double mark = this.Combine(i => i.Symbol.Mark);
        if (!double.IsNaN(mark))
            this.OnMessageQuote(new Mark(this.Id, time, mark));
    }

    /// <summary>Joins the legs' parts (weight × price) by the price modifier; NaN while a leg lacks a symbol or price.</summary>
    private double Combine(Func<SyntheticItem, double> price)
    {
        var legs = this.Items;
        if (legs.Count == 0 || legs.Any(i => i.Symbol == null))
            return double.NaN;
        double result = this.PriceModifierType == SyntheticPriceModifierType.Multiplication ? 1 : 0;
        foreach (var leg in legs)
        {
            double part = leg.Weight * price(leg);
            if (double.IsNaN(part))
                return double.NaN;
            result = this.PriceModifierType == SyntheticPriceModifierType.Multiplication ? result * part : result + part;
        }
        return result;
    }

    /// <summary>The legs as settings (symbol id, connection id, coefficient, trade ratio each), the history option
    /// and group; setting them back finds each leg's symbol in the core by its ids.</summary>
    private List<SettingItem> LegsSettings
    {
        get
        {
            var legs = this.Items.Select(i => (SettingItem)new SettingItemGroup(LegKey, new List<SettingItem>
            {
                new SettingItemString(LegSymbolKey, i.Symbol?.Id),
                new SettingItemString(LegConnectionKey, i.Symbol?.ConnectionId),
                new SettingItemDouble(CoefficientKey, i.Coefficient),
                new SettingItemDouble(TradeRatioKey, i.TradeRatio),
            })).ToList();
            return new List<SettingItem>
            {
                new SettingItemGroup(LegsKey, legs),
                new SettingItemBoolean(ForceTicksKey, this.ForceUseTicksForHistory),
                new SettingItemString(GroupKey, this.Group?.GroupName ?? string.Empty),
            };
        }
        set
        {
            this.ForceUseTicksForHistory = value.GetValueOrDefault(this.ForceUseTicksForHistory, ForceTicksKey);
            string group = value.GetValueOrDefault(string.Empty, GroupKey);
            this.Group = string.IsNullOrEmpty(group) ? null : new SyntheticGroup(group);
            if (value.GetItemByName(LegsKey)?.Value is not IList<SettingItem> legs)
                return;
            var newItems = new List<SyntheticItem>();
            foreach (var leg in legs.OfType<SettingItemGroup>())
            {
                if (leg.Value is not IList<SettingItem> values)
                    continue;
                string symbolId = values.GetValueOrDefault<string>(null, LegSymbolKey);
                string connectionId = values.GetValueOrDefault<string>(null, LegConnectionKey);
                newItems.Add(new SyntheticItem
                {
                    Symbol = Core.Instance.Symbols.FirstOrDefault(s => s.Id == symbolId && s.ConnectionId == connectionId),
                    Coefficient = values.GetValueOrDefault(1d, CoefficientKey),
                    TradeRatio = values.GetValueOrDefault(1d, TradeRatioKey),
                });
            }
            lock (this.legsLocker)
                this.items = newItems;
            foreach (var symbol in newItems.Select(i => i.Symbol).Where(s => s != null).Distinct())
                this.Listen(symbol);
        }
    }
}
