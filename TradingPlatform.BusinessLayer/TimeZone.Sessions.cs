namespace TradingPlatform.BusinessLayer;

/// <summary>Time zones order by their offset from UTC, then id (a drop-down item holds the zone as its comparable value).</summary>
public partial class TimeZone : IComparable
{
    public int CompareTo(object obj)
    {
        if (obj is not TimeZone other)
            return 1;
        int byOffset = (this.TimeZoneInfo?.BaseUtcOffset ?? TimeSpan.Zero).CompareTo(other.TimeZoneInfo?.BaseUtcOffset ?? TimeSpan.Zero);
        return byOffset != 0 ? byOffset : string.CompareOrdinal(this.Id, other.Id);
    }
}
