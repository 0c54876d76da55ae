namespace KuCoinVendor.Common
{
    /// <summary>A symbol that can be traded (the part's SpotSymbol says so); nothing more is asked of it.</summary>
    internal interface ITradableSymbol
    {
    }
}
