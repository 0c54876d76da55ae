namespace BybitV5API.API.Models
{
    /// <summary>
    /// Mark price interface
    /// </summary>
    public interface IBybitMarkPrice : IBybitTimeBased
    {
        /// <summary>
        /// Mark price
        /// </summary>
        double? MarkPrice { get; }
    }
}
