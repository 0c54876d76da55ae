namespace BybitV5API.API.Models
{
    /// <summary>
    /// Option underlier price interface
    /// </summary>
    public interface IBybitOptionUnderlierPrice : IBybitTimeBased
    {
        /// <summary>
        /// Underlying price
        /// </summary>
        double? UnderlyingPrice { get; }
    }
}
