namespace SelmeRen.API.Models
{
    /// <summary>
    /// Trade direction.
    /// </summary>
    public enum SelmeRenSide
    {
        Buy,
        Sell
    }
}
