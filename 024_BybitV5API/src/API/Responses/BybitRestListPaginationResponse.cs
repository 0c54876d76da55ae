/*
 * Adds nextPageCursor to a paged list; TotalSize counts this page only and is 0 when the list is
 * missing.
 */
namespace BybitV5API.API.Responses
{
    public class BybitRestListPaginationResponse<TItem> : BybitRestListResult<TItem>, IBybitRestPaginationResult<TItem>
    {
        [System.Text.Json.Serialization.JsonPropertyName("nextPageCursor")]
        public string Cursor { get; set; }

        public int? TotalSize => List?.Length ?? 0;

        public TItem[] Items => List;
    }
}
