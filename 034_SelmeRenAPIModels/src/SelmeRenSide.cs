namespace SelmeRen.API.Models
{
    /// <summary>
    /// Trade direction.
    /// </summary>
    public enum SelmeRenSide
    {
        Buy,
        Sell,
        // Names the vendor (054) reads.
        Bid = Buy,
        Ask = Sell
    }
}
