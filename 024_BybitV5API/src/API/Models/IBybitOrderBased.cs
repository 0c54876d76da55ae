namespace BybitV5API.API.Models
{
    /// <summary>
    /// Order based interface
    /// </summary>
    public interface IBybitOrderBased
    {
        /// <summary>
        /// Order type. Market,Limit.
        /// </summary>
        BybitOrderType? OrderType { get; }

        /// <summary>
        /// Stop order type
        /// </summary>
        BybitStopOrderType? StopOrderType { get; }

        /// <summary>
        /// Order id
        /// </summary>
        string? Id { get; }
    }
}
