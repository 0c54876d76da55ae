/*
 * Adapts a candle list to the pagination interface as one page, and Cursor is always null.
 */
using BybitV5API.API.Models;

namespace BybitV5API.API.Responses
{
    public class BybitRestCandleResponse : BybitRestListResult<BybitCandle>, IBybitRestPaginationResult<BybitCandle>
    {
        public BybitCandle[] Items => List;
        public string Cursor => null;
        public int? TotalSize => Items?.Length;
    }
}
