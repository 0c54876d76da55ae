namespace TradingPlatform.BusinessLayer;

/// <summary>DateTime helpers the parts call as extensions.</summary>
public static class DateTimeKindExtensions
{
    /// <summary>The same time marked with the given kind (the value is returned; DateTime is immutable).</summary>
    public static DateTime SetKind(this DateTime dateTime, DateTimeKind kind) => DateTime.SpecifyKind(dateTime, kind);
}
