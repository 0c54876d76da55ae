namespace BybitV5API.Trading
{/// <summary>
 /// Event on wallet
 /// </summary>
 /// <param name="wallet">New wallet data</param>
    public delegate void BybitOnWalletEventHandler(API.Models.BybitWalletBalance wallet);

    /// <summary>
    /// Event on position
    /// </summary>
    /// <param name="position">New position</param>
    public delegate void BybitOnPositionEventHandler(API.Models.BybitPosition position);

    /// <summary>
    /// Event on order
    /// </summary>
    /// <param name="order">New order</param>
    public delegate void BybitOnOrderEventHandler(API.Models.BybitOrder order);

    /// <summary>
    /// Event on execution
    /// </summary>
    /// <param name="execution">New execution</param>
    public delegate void BybitOnExecutionEventHandler(API.Models.BybitExecution execution);

}
