/*
 * Screener snapshot reply with column names, shared values and per-instrument entries holding an
 * id and untyped values.
 */
namespace DxFeedVendor.Models.ScreenerRequest;

public record ScreenerResponse
{
    public int After { get; init; }
    public string[] ColumnValueNames { get; init; }
    
    public object[] CommonValues { get; init; }
    /// <summary>
    /// The batch screening method keeps a reply only when this is not null.
    /// </summary>
    public Entry[] Entries { get; init; }
    public int Other { get; init; }
    
    public record Entry
    {
        public int Id { get; set; }
        public object[]? Values { get; set; }
    }
}
