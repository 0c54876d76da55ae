namespace 냬
{
    /// <summary>The available-balance change of the futures wallet topic (WSWallet; DerivativeBalance.Update).</summary>
    internal interface IAvailableBalanceChange
    {
        double? AvailableBalance { get; }
        double? HoldBalance { get; }
    }

    /// <summary>The order-margin change of the futures wallet topic (WSWallet; DerivativeBalance.Update).</summary>
    internal interface IOrderMarginChange
    {
        double? OrderMargin { get; }
    }
}
