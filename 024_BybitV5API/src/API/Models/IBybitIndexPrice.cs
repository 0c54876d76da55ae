namespace BybitV5API.API.Models
{
    /// <summary>
    /// Index price interface
    /// </summary>
    public interface IBybitIndexPrice : IBybitTimeBased
    {
        /// <summary>
        /// Index price
        /// </summary>
        double? IndexPrice { get; }
    }
}
