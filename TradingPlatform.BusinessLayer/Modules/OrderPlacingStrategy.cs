namespace TradingPlatform.BusinessLayer.Modules;

/// <summary>
/// Base of the order-placing strategies: a way to place one order request (in slices, with local brackets, at a time...).
/// PlaceOrder runs the strategy's OnPlaceOrder to its end on the calling thread; a strategy that refuses the request
/// (throws) makes PlaceOrder return a failure with its message, which its log also keeps. Cancel asks a running strategy
/// to stop (OnCancel).
/// </summary>
public abstract partial class OrderPlacingStrategy : ExecutionEntity
{
    private readonly List<LoggerEvent> logs = new();

    public string Id { get; } = Guid.NewGuid().ToString("N");
    public ScriptKey Key { get; internal set; }
    public OrderPlacingStrategyState State { get; private set; } = OrderPlacingStrategyState.Created;

    /// <summary>The request the strategy was last asked to place.</summary>
    public PlaceOrderRequestParameters LastPlaceRequest { get; private set; }

    public event Action<OrderPlacingStrategyState> StateChanged;
    public event Action<LoggerEvent> NewLog;

    protected OrderPlacingStrategy()
    {
        this.Key = ScriptKey.Create(this.GetType());
    }

    public LoggerEvent[] Logs
    {
        get
        {
            lock (this.logs)
                return this.logs.ToArray();
        }
    }

    public TradingOperationResult PlaceOrder(PlaceOrderRequestParameters placeOrderRequest)
    {
        long requestId = placeOrderRequest?.RequestId ?? 0;
        if (placeOrderRequest == null)
            return TradingOperationResult.CreateError(requestId, "No request");

        this.LastPlaceRequest = placeOrderRequest;
        this.ChangeState(OrderPlacingStrategyState.Running);
        this.Log($"{this.Name} started. Order request: {placeOrderRequest.Message}", StrategyLoggingLevel.Info);
        try
        {
            this.OnPlaceOrder(placeOrderRequest);
            this.ChangeState(this.State == OrderPlacingStrategyState.Stopping ? OrderPlacingStrategyState.Cancelled : OrderPlacingStrategyState.Finished);
            this.Log($"{this.Name} finished", StrategyLoggingLevel.Info);
            return TradingOperationResult.CreateSuccess(requestId);
        }
        catch (Exception ex)
        {
            var cancelled = ex is OperationCanceledException || ex.InnerException is OperationCanceledException;
            string message = ex is AggregateException { InnerException: not null } aggregate && aggregate.InnerExceptions.Count == 1 && ex.GetType() == typeof(AggregateException)
                ? aggregate.InnerException.Message
                : ex.Message;
            this.Log(message, cancelled ? StrategyLoggingLevel.Info : StrategyLoggingLevel.Error);
            this.ChangeState(cancelled ? OrderPlacingStrategyState.Cancelled : OrderPlacingStrategyState.Failed);
            return TradingOperationResult.CreateError(requestId, message);
        }
    }

    /// <summary>Asks the running strategy to stop.</summary>
    public void Cancel()
    {
        if (this.State is not (OrderPlacingStrategyState.Running or OrderPlacingStrategyState.WaitConditions or OrderPlacingStrategyState.Processing))
            return;
        this.ChangeState(OrderPlacingStrategyState.Stopping);
        this.OnCancel();
    }

    /// <summary>Cancels the strategy where it runs and drops it from the created strategies.</summary>
    public void Remove()
    {
        this.Cancel();
        Core.Instance.OrderPlacingStrategies.Remove(this);
    }

    /// <summary>A short text of the strategy's settings.</summary>
    public virtual string FormatParameters() => string.Empty;

    protected abstract void OnPlaceOrder(PlaceOrderRequestParameters placeOrderRequest);

    protected virtual void OnCancel()
    { }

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
        lock (this.logs)
            this.logs.Add(loggerEvent);
        this.NewLog?.Invoke(loggerEvent);
    }

    private void ChangeState(OrderPlacingStrategyState state)
    {
        if (this.State == state)
            return;
        this.State = state;
        this.StateChanged?.Invoke(state);
    }
}
