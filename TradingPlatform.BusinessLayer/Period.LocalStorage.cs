namespace TradingPlatform.BusinessLayer;

public partial struct Period
{
    /// <summary>Reads a period from its text form (as ToString writes it, e.g. "5 Minute").</summary>
    public static bool TryParse(string text, out Period period)
    {
        period = default;
        var parts = text?.Split(' ', StringSplitOptions.RemoveEmptyEntries);
        if (parts is not { Length: 2 }
            || !int.TryParse(parts[0], System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out var multiplier)
            || !Enum.TryParse(parts[1], out BasePeriod basePeriod))
            return false;

        period = new Period(basePeriod, multiplier);
        return true;
    }
}
