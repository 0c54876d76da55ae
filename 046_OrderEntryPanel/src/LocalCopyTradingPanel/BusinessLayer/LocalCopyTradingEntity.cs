using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using JetBrains.Annotations;
using LocalCopyTradingPanel.BusinessLayer.Synchronization;
using LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;

namespace LocalCopyTradingPanel.BusinessLayer;

/// <summary>
/// Binds common information about orders copy panel item.
/// </summary>
[UsedImplicitly]
public abstract class LocalCopyTradingEntity : BindableEntity, ICustomizable, IDisposable, IConnectionStateDependent, ICopyTradingContext
{
    private string connectionId;
    private Connection connection;
    private Account account;
    private bool isActive;
    private readonly ConnectionStateObserver connectionStateObserver;

    /// <summary>
    /// Connection unique identifier.
    /// </summary>
    [Bindable("connectionId")]
    public string ConnectionId
    {
        get => connectionId;
        set
        {
            // The setters return early when the value is unchanged, so the cascade connection,
            // then account, then cache rebuild runs only on a real change.
            if (!SetValue(ref connectionId, value))
            {
                return;
            }

            // The connection is resolved from the id, and setting it can in turn re-resolve the
            // account.
            Connection = Core.Instance.Connections[ConnectionId];
        }
    }

    /// <summary>
    /// Connection instance.
    /// </summary>
    [Bindable("connection")]
    public virtual Connection Connection
    {
        get => connection;
        set
        {
            if (!SetValue(ref connection, value))
            {
                return;
            }

            if (Account is not null)
            {
                // The account is looked up again from its create info, so the held Account belongs
                // to the current connection instance.
                Account = Core.Instance.GetAccount(Account?.CreateInfo());
            }
        }
    }

    /// <summary>
    /// Account which used for copy trading operations.
    /// </summary>
    [Bindable("account")]
    public Account Account
    {
        get => account;
        set
        {
            if (!SetValue(ref account, value))
            {
                return;
            }

            // Changing the account or the active flag rebuilds the snapshot of orders that already
            // exist.
            ReinitializeCache();
        }
    }

    /// <summary>
    /// Indicates if copy trading is active for this entity.
    /// </summary>
    [Bindable("isActive")]
    public bool IsActive
    {
        get => isActive;
        set
        {
            if (!SetValue(ref isActive, value))
            {
                return;
            }

            ReinitializeCache();
        }
    }

    /// <summary>
    /// List of order ids which needs to be copied.
    /// </summary>
    public HashSet<string> ExistingOrdersCache { get; }

    /// <summary>
    /// Mapper which helps to copy orders from primary account to dependency account.
    /// </summary>
    public ICopyTradingSymbolsMapper SymbolsMapper { get; set; }

    /// <summary>
    /// Statuses for copy trading orders which not received confirmation yet.
    /// </summary>
    public IDictionary<string, OrderState> OrderStates { get; }

    private protected LocalCopyTradingEntity()
    {
        // The observer reports only the Connected, Disconnecting and Connecting states to this
        // entity.
        connectionStateObserver = new ConnectionStateObserver(this, ConnectionStateObserverPriority.Normal,
            ConnectionState.Connected, ConnectionState.Disconnecting, ConnectionState.Connecting);

        ExistingOrdersCache = new HashSet<string>();
        OrderStates = new Dictionary<string, OrderState>();

        // This subscription to the shared Core instance must be undone in Dispose, or the entity
        // keeps receiving order removals.
        Core.Instance.OrderRemoved += CoreOnOrderRemoved;
    }

    /// <summary>
    /// Reinitializes existing orders cache.
    /// </summary>
    internal protected virtual void ReinitializeCache()
    {
        // Cleared before the checks, so the cache is empty whenever the entity is inactive,
        // disconnected or its account is not in the default state.
        ExistingOrdersCache.Clear();

        if (!IsActive)
        {
            return;
        }

        if (Connection is null || Account is not BusinessObject { State: default(BusinessObjectState) })
        {
            return;
        }

        // Only this account's orders that are not linked yet are cached, so orders placed before
        // activation can be told apart from new ones.
        var notLinkedOrders = Connection.BusinessObjects.Orders
            .Where(o => Equals(o.Account, Account) && !IsOrderLinked(o.Id)).ToList();
        foreach (var order in notLinkedOrders)
        {
            ExistingOrdersCache.Add(order.Id);
        }
    }

    /// <summary>
    /// Disposes entity.
    /// </summary>
    public virtual void Dispose()
    {
        Core.Instance.OrderRemoved -= CoreOnOrderRemoved;
        connectionStateObserver?.Dispose();
    }

    /// <inheritdoc/>
    public override string ToString()
    {
        return $"{Connection?.Name} ({Account})";
    }

    private void CoreOnOrderRemoved(Order order)
    {
        if (!IsRelatedTradingObject(order))
        {
            return;
        }

        ExistingOrdersCache.Remove(order.Id);
    }

    /// <summary>
    /// Returns true if passed order belongs to entity.
    /// </summary>
    /// <param name="tradingObject">Trading object instance.</param>
    /// <returns>True if trading object related with this entity otherwise false.</returns>
    public bool IsRelatedTradingObject(ITradingObject tradingObject)
    {
        if (tradingObject is null)
        {
            return false;
        }

        // The connection id and the account must both match; a null trading object is never
        // related.
        return tradingObject.ConnectionId == ConnectionId && Equals(tradingObject.Account, Account);
    }

    /// <summary>
    /// Updates state of copied order.
    /// </summary>
    /// <param name="orderId">Id of the copied order.</param> 
    /// <param name="status">Copied order status.</param>
    public void UpdateOrderState(string orderId, OrderStatus status)
    {
        if (!OrderStates.TryGetValue(orderId, out var state))
        {
            // A state entry is created on the first status seen for an order and updated on every
            // later status.
            OrderStates.Add(orderId, state = new OrderState());
        }

        state.Update(status);
    }

    /// <inheritdoc/>
    public abstract bool IsOrderLinked(string orderId);

    /// <inheritdoc/>
    public virtual IList<SettingItem> Settings
    {
        get
        {
            return new List<SettingItem>
            {
                new SettingItemString("connectionId", ConnectionId)
                {
                    VisibilityMode = VisibilityMode.Hidden
                },
                new SettingItemAccount("account", Account)
                {
                    VisibilityMode = VisibilityMode.Hidden
                },
                new SettingItemBoolean("isActive", IsActive)
                {
                    VisibilityMode = VisibilityMode.Hidden
                }
            };
        }
        set
        {
            ConnectionId = value.GetValueOrDefault(ConnectionId, "connectionId");
            Account = value.GetValueOrDefault(Account, "account");
            IsActive = value.GetValueOrDefault(IsActive, "isActive");
        }
    }

    /// <inheritdoc/>
    public ConnectionDependency GetConnectionStateDependency()
    {
        return new ConnectionDependency
        {
            Behavior = ConnectionDependencyBehavior.Disable,
            DependentConnectionsIds = new[] { ConnectionId }
        };
    }

    /// <inheritdoc/>
    public virtual void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e)
    {
        // Any state other than Connected clears the connection, which in turn cascades to
        // re-resolving the account and rebuilding the cache.
        Connection = e.NewState == ConnectionState.Connected ? connection : null;
        // Symbol maps are refreshed on every state change, including disconnects.
        SymbolsMapper.UpdateMaps();
    }
}
