/*
 * Defines ItemColumn subclasses that turn one bar of the chart's Series into display text. They
 * show its time, a slot-9 value formatted with Symbol.FormatPrice, its bar number counted from the
 * end, a slot-3 value, and the percentage change of slot 3 from the previous bar. Each
 * GetFormattedValue first checks 난.InfoWindowValues.낿 for the bar and defers to the base
 * implementation when that returns true. TimeValue and IndexValue implement RangesWithHeaderItem,
 * so ItemBarComponent draws them in its header band with labels, in HeaderSortIndex order.
 */
using ChartInfo.Base;
using ChartInfo.Common;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using static ChartInfo.Text.TextLiterals;
using loc = TradingPlatform.BusinessLayer.loc;

namespace ChartInfo;

/// <summary>
/// Represent time column
/// </summary>
class TimeValue : ItemColumn, RangesWithHeaderItem
{
    public TimeValue(Chart s) : base(s)
    {
        // Starts hidden, and the header band draws only visible items, so the time appears only
        // after Visible is set.
        Visible = false;
    }

    protected override string LongName => loc.key("Time");

    protected override string ShortName => loc.key(nameof(Resources.lbTime));

    public int HeaderSortIndex => 20;

    public bool DrawLabel => true;

    protected override string GetFormattedValue(InfoWindowData args)
    {
        // The value shown here is the bar's time in the chart's time zone.
        if (난.InfoWindowValues.낿(args.BarIndex, Series))
            return base.GetFormattedValue(args);

        // GetTime fills both variables by reference; only the first is used, read as UTC ticks and
        // converted to the chart model's current time zone before formatting.
        long time = 0L;
        long time2 = 0L;
        Series.GetTime(args.BarIndex, ref time, ref time2);
        return TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedLongTime(TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(new System.DateTime(time, System.DateTimeKind.Utc), chart.Model.CurrentTimeZone));
    }
}

/// <summary>
/// Represent location column
/// </summary>
class LocationValue : ItemColumn
{
    public LocationValue(Chart s) : base(s)
    {
    }

    protected override string LongName => loc.key(nameof(Resources.lbMarket));

    protected override string ShortName => loc.key(nameof(Resources.lbMarket));

    protected override string GetFormattedValue(InfoWindowData a)
    {
        if (난.InfoWindowValues.낿(a.BarIndex, Series))
            return base.GetFormattedValue(a);

        double value = Series.GetValue(a.BarIndex, 9);

        // The negated comparison also catches NaN, so zero, negative and NaN values all show
        // NO_VALUE_LABEL.
        if (!(value > 0))
            return NO_VALUE_LABEL;

        return Symbol.FormatPrice(value);
    }
}

/// <summary>
/// Represent index column
/// </summary>
class IndexValue : ItemColumn, RangesWithHeaderItem
{
    public IndexValue(Chart s) : base(s)
    {
    }

    protected override string LongName => loc.key(nameof(Resources.BarNumber));

    protected override string ShortName => loc.key(nameof(Resources.lbBars));

    public int HeaderSortIndex => 10;

    public bool DrawLabel => true;

    protected override string GetFormattedValue(InfoWindowData a)
    {
        if (난.InfoWindowValues.낿(a.BarIndex, Series))
            return base.GetFormattedValue(a);

        // Counts back from the series end: with 100 bars, BarIndex 99 shows 0 and BarIndex 0 shows
        // 99.
        return (Series.Count - 1 - a.BarIndex).ToString();
    }
}

/// <summary>
/// Represent close price
/// </summary>
class CloseValue : ItemColumn
{
    public CloseValue(Chart s) : base(s)
    {
    }

    protected override string LongName => loc.key(nameof(Resources.Close));

    protected override string ShortName => loc.key(nameof(Resources.lbClose));

    protected override string GetFormattedValue(InfoWindowData a)
    {
        if (난.InfoWindowValues.낿(a.BarIndex, Series))
            return base.GetFormattedValue(a);

        // Reads the series value at slot 3 for this bar.
        double value = Series.GetValue(a.BarIndex, 3);

        if (!(value > 0))
            return NO_VALUE_LABEL;

        return Symbol.FormatPrice(value);
    }
}

/// <summary>
/// Represent change percentage
/// </summary>
class ChangeValue : ItemColumn
{
    public ChangeValue(Chart s) : base(s)
    {
    }

    protected override string LongName => loc.key(nameof(Resources.lbChangePct));

    protected override string ShortName => loc.key(nameof(Resources.lbChangePct));

    protected override string GetFormattedValue(InfoWindowData a)
    {
        // Both this bar and the previous one are checked, since the change needs both values.
        if (난.InfoWindowValues.낿(a.BarIndex, Series) ||
            난.InfoWindowValues.낿(a.BarIndex - 1, Series))
        {
            return base.GetFormattedValue(a);
        }

        double v1 = Series.GetValue(a.BarIndex - 1, 3);
        double v2 = Series.GetValue(a.BarIndex, 3);

        // In log mode both stored values are converted back before the change is computed.
        if (Series.settings.DataType == ChartCashItemSeriesDataType.Log)
        {
            v1 = Series.settings.logDataConverter.Revert(v1);
            v2 = Series.settings.logDataConverter.Revert(v2);
        }

        // Example: v1 = 50 and v2 = 51 give 1 / 50 × 100 = 2.00. The division runs before the v1
        // check; with v1 = 0 it yields infinity or NaN without throwing, and NO_VALUE_LABEL is
        // returned instead.
        double change = System.Math.Round((v2 - v1) / System.Math.Abs(v1) * 100, 2);

        if (v1 != 0)
            return change.ToString(Resources.gfPct);
        else
            return NO_VALUE_LABEL;
    }
}
