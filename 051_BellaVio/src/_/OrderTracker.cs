/*
 * Keeps the latest update for one order ID and reports whether each new update differs from the
 * one before.
 */
#nullable enable
using System;
using BellaVio.Models;

namespace 낭;

internal class OrderTracker
{
    private readonly string orderId;
    public string OrderId => orderId;
    
    private long? strategyId;
    public long? StrategyId
    {
        get => strategyId;
        private set => strategyId = value;
    }
    
    private ValratecOrderUpdateModel lastState;
    public ValratecOrderUpdateModel LastState
    {
        get => lastState;
        private set => lastState = value;
    }

    public OrderTracker(string orderId, ValratecOrderUpdateModel state)
    {
        this.orderId = orderId;
        LastState = state;
        // StrategyId is set only from this first state. UpdateState never touches it, so a
        // strategy ID that arrives in a later update is never recorded.
        if (state.StrategyId.HasValue)
        {
            StrategyId = state.StrategyId;
        }
    }

    /// <summary>
    /// Updates for another order ID are ignored and return false. Otherwise LastState is replaced
    /// even when the states are equal, and the result is true only if Equals found a difference.
    /// </summary>
    internal bool UpdateState(ValratecOrderUpdateModel state)
    {
        if (state.OrderRecordId != OrderId)
        {
            return false;
        }

        bool flag = !LastState.Equals(state);
        LastState = state;
        return flag;
    }
}
