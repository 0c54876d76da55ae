namespace 냬
{
    /// <summary>The available-balance change of the futures wallet topic (WSWallet; DerivativeBalance.Update).</summary>
    internal interface 냬냌
    {
        double? AvailableBalance { get; }
        double? HoldBalance { get; }
    }

    /// <summary>The order-margin change of the futures wallet topic (WSWallet; DerivativeBalance.Update).</summary>
    internal interface 냬냛
    {
        double? OrderMargin { get; }
    }
}
