using System.Reflection;

namespace TradingPlatform.BusinessLayer.Modules;

/// <summary>The registry of the order-placing strategies of the program's parts, and of the strategies created from them.</summary>
public sealed partial class OrderPlacingStrategiesManager
{
    private readonly object locker = new();
    private PlaceOrderStrategies.OrderPlacingStrategyInfo[] all = Array.Empty<PlaceOrderStrategies.OrderPlacingStrategyInfo>();
    private readonly List<OrderPlacingStrategy> created = new();

    /// <summary>A strategy was created from the registry (the order placing strategies panel adds its row).</summary>
    public event Action<OrderPlacingStrategy> StrategyCreated;
    /// <summary>A created strategy was removed.</summary>
    public event Action<OrderPlacingStrategy> StrategyRemoved;

    public PlaceOrderStrategies.OrderPlacingStrategyInfo[] All
    {
        get
        {
            lock (this.locker)
                return this.all;
        }
    }

    public OrderPlacingStrategy[] Created
    {
        get
        {
            lock (this.locker)
                return this.created.ToArray();
        }
    }

    internal void Initialize()
    {
        var infos = new List<PlaceOrderStrategies.OrderPlacingStrategyInfo>();
        foreach (var type in PartsLoader.FindTypes<OrderPlacingStrategy>())
        {
            if (type.GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, Type.EmptyTypes) == null)
                continue;
            try
            {
                infos.Add(new PlaceOrderStrategies.OrderPlacingStrategyInfo(type, ((OrderPlacingStrategy)Activator.CreateInstance(type, nonPublic: true)).Name));
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, $"Order placing strategy {type.FullName} can't be created");
            }
        }

        lock (this.locker)
            this.all = infos.ToArray();
    }

    public OrderPlacingStrategy CreateStrategy(ScriptInfo info)
    {
        if (info?.Type == null)
            return null;

        var strategy = (OrderPlacingStrategy)Activator.CreateInstance(info.Type, nonPublic: true);
        strategy.Key = info.Key;
        lock (this.locker)
            this.created.Add(strategy);
        this.StrategyCreated?.Invoke(strategy);
        return strategy;
    }

    internal void Remove(OrderPlacingStrategy strategy)
    {
        bool removed;
        lock (this.locker)
            removed = this.created.Remove(strategy);
        if (removed)
            this.StrategyRemoved?.Invoke(strategy);
    }
}
