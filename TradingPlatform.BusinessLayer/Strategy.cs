namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Base of the trading strategies that the core's registry finds in the parts. Run and Stop move it through its states
/// and call the subclass's OnRun/OnStop; Log writes to its own log, which its listeners (NewLog) receive.
/// </summary>
public abstract partial class Strategy
{
    private readonly object stateLocker = new();
    private IList<SettingItem> settings = new List<SettingItem>();

    public string Id { get; } = Guid.NewGuid().ToString("N");
    public ScriptKey Key { get; internal set; }
    public string Name { get; protected set; }
    public string Description { get; protected set; }
    public StrategyState State { get; private set; } = StrategyState.NotStarted;

    public event StrategyEventHandler NewLog;
    internal event StrategyEventHandler StateChanged;

    protected Strategy()
    {
        this.Name = this.GetType().Name;
        this.Key = ScriptKey.Create(this.GetType());
    }

    /// <summary>The strategy's settings. Setting a list applies each item's value to the setting of the same name.</summary>
    public override IList<SettingItem> Settings
    {
        get => this.settings;
        set
        {
            if (value == null)
                return;

            foreach (var item in value)
            {
                var own = this.settings.GetItemByName(item.Name);
                if (own != null && !ReferenceEquals(own, item))
                    own.Value = item.Value;
                else if (own == null)
                    this.settings.Add(item);
            }
            this.SettingsChanged?.Invoke(this);
        }
    }

    public void Run()
    {
        lock (this.stateLocker)
        {
            if (this.State is StrategyState.Running or StrategyState.Launching)
                return;
        }

        this.ChangeState(StrategyState.Launching);
        try
        {
            this.OnRun();
            this.ChangeState(StrategyState.Running);
        }
        catch (Exception ex)
        {
            this.Log(ex.Message, StrategyLoggingLevel.Error);
            this.ChangeState(StrategyState.Stopped);
        }
    }

    public void Stop()
    {
        lock (this.stateLocker)
        {
            if (this.State is not (StrategyState.Running or StrategyState.Launching))
                return;
        }

        this.ChangeState(StrategyState.PendingStop);
        try
        {
            this.OnStop();
        }
        catch (Exception ex)
        {
            this.Log(ex.Message, StrategyLoggingLevel.Error);
        }
        this.ChangeState(StrategyState.Stopped);
    }

    /// <summary>The strategy's result figures.</summary>
    public List<StrategyMetric> GetMetrics() => this.OnGetMetrics() ?? new List<StrategyMetric>();

    protected virtual void OnCreated()
    { }

    protected virtual void OnRun()
    { }

    protected virtual void OnStop()
    { }

    protected virtual void OnRemove()
    { }

    protected virtual List<StrategyMetric> OnGetMetrics() => new();

    protected void Log(string message, StrategyLoggingLevel level = StrategyLoggingLevel.Info)
    {
        var loggerEvent = new LoggerEvent
        {
            Date = DateTime.UtcNow,
            Event = message,
            Type = level switch
            {
                StrategyLoggingLevel.Error => LoggingLevel.Error,
                StrategyLoggingLevel.Trading => LoggingLevel.Trading,
                StrategyLoggingLevel.Debug => LoggingLevel.Debug,
                StrategyLoggingLevel.Trace => LoggingLevel.Trace,
                _ => LoggingLevel.Info
            }
        };
        this.KeepLog(loggerEvent);
        this.NewLog?.Invoke(this, new StrategyEventArgs(this.State, loggerEvent));
    }

    internal void Created() => this.OnCreated();

    internal void Removed()
    {
        this.Stop();
        this.OnRemove();
        this.ChangeState(StrategyState.Removing);
    }

    private void ChangeState(StrategyState state)
    {
        lock (this.stateLocker)
        {
            if (this.State == state)
                return;
            this.State = state;
        }
        this.StateChanged?.Invoke(this, new StrategyEventArgs(state));
    }

    public override string ToString() => this.Name;
}
