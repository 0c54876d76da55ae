namespace BybitV5API.API.Responses
{
    /// <summary>
    /// Objects containing result lists
    /// </summary>
    /// <typeparam name="TResult"></typeparam>
    public interface IBybitRestPaginationResult<TResult>
    {
        /// <summary>
        /// Object array
        /// </summary>
        public TResult[] Items { get; }

        /// <summary>
        /// Cursor, can be used to get more items. Null, if all items were received.
        /// </summary>
        public string? Cursor {get;}

        /// <summary>
        /// Total number of objects on the server
        /// </summary>
        public int? TotalSize {get;}
    }
}
