namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Two ranges are the same range when they are of one type and period (a Current range also of one offset) or, fixed
/// (Custom), of the same bounds. 046's chart panel finds its chart's range among the allowed ranges this way (its range
/// selector and the time frame screen's favourites).
/// </summary>
public partial class DateTimeRange : IEquatable<DateTimeRange>
{
    public bool Equals(DateTimeRange other)
    {
        if (other is null)
            return false;
        if (ReferenceEquals(this, other))
            return true;
        if (this.RangeType != other.RangeType)
            return false;
        if (this.RangeType == DateTimeRangeType.Custom)
            return this.from == other.from && this.to == other.to;
        return this.Period == other.Period && Nullable.Equals(this.offset, other.offset);
    }

    public override bool Equals(object obj) => obj is DateTimeRange other && this.Equals(other);

    public override int GetHashCode() => HashCode.Combine(this.RangeType, this.RangeType == DateTimeRangeType.Custom ? default : this.Period);

    public static bool operator ==(DateTimeRange left, DateTimeRange right) => left is null ? right is null : left.Equals(right);

    public static bool operator !=(DateTimeRange left, DateTimeRange right) => !(left == right);
}
