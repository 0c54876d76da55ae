namespace TradingPlatform.BusinessLayer;

/// <summary>The registry of the strategies that the program's parts hold, and of the strategies created from them.</summary>
public sealed partial class StrategiesManager
{
    private readonly object locker = new();
    private StrategyInfo[] all = Array.Empty<StrategyInfo>();
    private readonly List<Strategy> created = new();

    /// <summary>Every strategy class found in the parts.</summary>
    public StrategyInfo[] All
    {
        get
        {
            lock (this.locker)
                return this.all;
        }
    }

    /// <summary>The strategies created and not yet deleted.</summary>
    public Strategy[] Created
    {
        get
        {
            lock (this.locker)
                return this.created.ToArray();
        }
    }

    public event StrategyEventHandler StrategyStateChanged;
    public event Action<Strategy> StrategyCreated;
    public event Action<Strategy> StrategyRemoved;

    internal void Initialize()
    {
        var infos = new List<StrategyInfo>();
        foreach (var type in PartsLoader.FindTypes<Strategy>())
        {
            if (type.GetConstructor(Type.EmptyTypes) == null)
                continue;
            infos.Add(new StrategyInfo(type, ReadName(type)));
        }

        var previous = this.All;
        lock (this.locker)
            this.all = infos.ToArray();
        this.RaiseScriptUpdates(previous);
    }

    public Strategy CreateStrategy(ScriptInfo info)
    {
        if (info?.Type == null)
            return null;

        var strategy = (Strategy)Activator.CreateInstance(info.Type);
        strategy.Key = info.Key;
        strategy.StateChanged += this.OnStrategyStateChanged;
        lock (this.locker)
            this.created.Add(strategy);

        strategy.Created();
        this.StrategyCreated?.Invoke(strategy);
        return strategy;
    }

    public void DeleteStrategy(Strategy strategy)
    {
        lock (this.locker)
        {
            if (!this.created.Remove(strategy))
                return;
        }

        strategy.Removed();
        strategy.StateChanged -= this.OnStrategyStateChanged;
        this.StrategyRemoved?.Invoke(strategy);
    }

    private void OnStrategyStateChanged(Strategy strategy, StrategyEventArgs e) => this.StrategyStateChanged?.Invoke(strategy, e);

    /// <summary>The name a strategy gives itself when created; its class name where creating it fails.</summary>
    private static string ReadName(Type type)
    {
        try
        {
            return ((Strategy)Activator.CreateInstance(type)).Name;
        }
        catch (Exception)
        {
            return type.Name;
        }
    }
}
