/*
 * Builds the rows of a chart's info window, where each concrete item turns one bar of the chart's
 * main price series into a label pair and a formatted value string. The abstract InfoWindowItem
 * holds the chart reference and calls Localize in its constructor, which fills the long and short
 * labels from the subclass's LongName and ShortName. A caller then calls UpdateValue with an
 * InfoWindowData for the hovered bar. That dispatches to the subclass's GetFormattedValue and
 * caches the string in FormattedValue. Most overrides first pass the bar index and series to
 * 난.InfoWindowValues.낿 and, when it returns true, fall back to the base result instead of reading
 * the series.
 */
using System;
using System.Globalization;

namespace InfoWindowItems
{
    /// <summary>
    /// Reads value slot 3 of the main series at the requested bar and hands the number to a
    /// formatting overload of 난.InfoWindowValues.낿.
    /// </summary>
    internal class ClosePriceItem : InfoWindowCore.InfoWindowItem
    {
        public ClosePriceItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낭냹());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낭낱());
            }
        }

        /// <summary>
        /// When the check on the bar index and series is true, the base result is returned and the
        /// series is not read at that bar.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            // The raw double goes to the four-argument overload together with the series, the
            // chart's symbol and the chart model, so that overload chooses the text.
            return 난.InfoWindowValues.낿(base.Series.GetValue(data.BarIndex, 3), base.Series, base.Symbol, chart.Model);
        }
    }

    /// <summary>
    /// A header item, because it implements 난.RangesWithHeaderItem; its date text depends on
    /// whether the series is aggregated at daily or longer periods.
    /// </summary>
    internal class DateItem : InfoWindowCore.InfoWindowItem, 난.RangesWithHeaderItem
    {
        public DateItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕냤());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냭낢());
            }
        }

        /// <summary>
        /// Header position for this item; TimeItem reports 5, so a header ordered by this value
        /// puts the date before the time.
        /// </summary>
        public int HeaderSortIndex
        {
            get
            {
                return 0;
            }
        }

        public bool DrawLabel
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Formats the bar's date, using a daily-bar correction for periods of one day or more and
        /// a time zone conversion otherwise.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            long value = 0L;
            long num = 0L;
            // GetTime writes two longs through ref. The first is used as UTC ticks, and the second
            // is passed only to the daily-bar correction.
            base.Series.GetTime(data.BarIndex, ref value, ref num);
            // The ?. chain yields null when the series has no CashItem, and the period is then
            // unknown.
            TradingPlatform.BusinessLayer.Period? value2 = base.Series.CashItem?.historicalData.Aggregation.GetPeriod;
            DateTime time = new DateTime(value, DateTimeKind.Utc);
            // A lifted comparison on a nullable is false when the value is null, so a missing
            // period falls through to the time zone path below.
            if (value2 >= TradingPlatform.BusinessLayer.Period.DAY1)
            {
                // The chart adjusts the bar time together with the second ticks value, and no time
                // zone conversion is applied on this path.
                return TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedDate(chart.GetCorrectDateForDailyBar(time, num));
            }
            // Intraday bars are shifted from UTC into the chart model's current time zone before
            // formatting.
            return TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedDate(TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(time, chart.Model.CurrentTimeZone));
        }
    }

    /// <summary>
    /// Shows the time left until the symbol's next funding time; it does not depend on the bar the
    /// cursor is over.
    /// </summary>
    internal class FundingCountdownItem : InfoWindowCore.InfoWindowItem
    {
        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕낳());
            }
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕냈());
            }
        }

        public FundingCountdownItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        /// <summary>
        /// The default text from g.qf.낣냔() is kept whenever the symbol has no FundingTime.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            string result = g.qf.낣냔();
            if (Symbol.FundingTime != null)
            {
                // The TimeSpan is FundingTime minus the current UTC time. It becomes negative once
                // the funding time has passed, for example a funding time 30 seconds ago gives
                // minus 30 seconds, which is formatted with the same pattern.
                result = (Symbol.FundingTime.Value - TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow).ToString(g.qf.낭냞());
            }
            return result;
        }
    }

    /// <summary>
    /// Displays value slot 20 of the series as plain text, without price or quantity formatting.
    /// </summary>
    internal class FormattedSeriesValueItem : InfoWindowCore.InfoWindowItem
    {
        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕낛());
            }
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕냫());
            }
        }

        public FormattedSeriesValueItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            // A NaN or default slot value is not formatted; the g.qf.낣냔() text is returned
            // instead.
            double value = base.Series.GetValue(data.BarIndex, 20);
            if (!TradingPlatform.BusinessLayer.Utils.DoubleExtensions.IsNanOrDefault(value))
            {
                // Uses double.ToString with a format string from g.qf; the culture is the current
                // thread culture, because none is passed.
                return value.ToString(g.qf.냕넀());
            }
            return g.qf.낣냔();
        }
    }

    /// <summary>
    /// Reads value slot 1 and formats it through the same four-argument overload that the open,
    /// close and low items use.
    /// </summary>
    internal class HighPriceItem : InfoWindowCore.InfoWindowItem
    {
        public HighPriceItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낣났());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냎냣());
            }
        }

        /// <summary>
        /// Falls back to the base text when the bar check is true, otherwise formats slot 1.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            return 난.InfoWindowValues.낿(base.Series.GetValue(data.BarIndex, 1), base.Series, base.Symbol, chart.Model);
        }
    }

    /// <summary>
    /// Hidden by default: the constructor clears Visible after the base constructor has set it to
    /// true.
    /// </summary>
    internal class HighLowRangeItem : InfoWindowCore.InfoWindowItem
    {
        public HighLowRangeItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
            Visible = false;
        }

        protected override string ShortName
        {
            get
            {
                // The label is built from fixed g.qf fragments around two localized keys. Because
                // Id returns LongName, the item's Id is this composed string rather than a single
                // key.
                return g.qf.냕냹() + TradingPlatform.BusinessLayer.loc.key(g.qf.냎냣()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.냕넉());
            }
        }

        protected override string LongName
        {
            get
            {
                return g.qf.냕냹() + TradingPlatform.BusinessLayer.loc.key(g.qf.낣났()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.낣낡());
            }
        }

        /// <summary>
        /// Computes slot 1 minus slot 2 at the bar, rounded to the chart's current tick size and
        /// formatted as a price.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            double value = base.Series.GetValue(data.BarIndex, 1);
            double value2 = base.Series.GetValue(data.BarIndex, 2);
            TradingPlatform.BusinessLayer.Symbol current = chart.Model.Symbol;
            // Example: slot 1 = 105.37, slot 2 = 100.00 and tick 0.25 give 5.37, which
            // RoundPriceToTickSize turns into a multiple of 0.25 before FormatPrice renders it.
            double num = current.RoundPriceToTickSize(value - value2, chart.Model.CurrentSymbolTickSize);
            return current.FormatPrice(num);
        }
    }

    /// <summary>
    /// Hidden by default; it shows the slot 1 to slot 2 distance as a percentage of slot 2.
    /// </summary>
    internal class HighLowPercentItem : InfoWindowCore.InfoWindowItem
    {
        public HighLowPercentItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
            Visible = false;
        }

        protected override string ShortName
        {
            get
            {
                return g.qf.냕냹() + TradingPlatform.BusinessLayer.loc.key(g.qf.냎냣()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.냕넉()) + g.qf.냕낥();
            }
        }

        protected override string LongName
        {
            get
            {
                return g.qf.냕냹() + TradingPlatform.BusinessLayer.loc.key(g.qf.낣났()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.낣낡()) + g.qf.냕낥();
            }
        }

        /// <summary>
        /// Returns the difference of slot 1 and slot 2 as a percentage of slot 2, rounded to two
        /// decimals in the current culture.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            double num = base.Series.GetValue(data.BarIndex, 1);
            double num2 = base.Series.GetValue(data.BarIndex, 2);
            // Example: slot 1 = 110 and slot 2 = 100 give (10 × 100) / 100 = 10. If slot 2 is 0,
            // double division yields Infinity or NaN, and Math.Round passes that through to the
            // string.
            return Math.Round((num - num2) * 100.0 / num2, 2).ToString(CultureInfo.CurrentCulture);
        }
    }

    /// <summary>
    /// Hidden by default; it expresses the distance between slots 2 and 1 as a tick count from the
    /// chart model's symbol.
    /// </summary>
    internal class HighLowTicksItem : InfoWindowCore.InfoWindowItem
    {
        public HighLowTicksItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
            Visible = false;
        }

        protected override string ShortName
        {
            get
            {
                return g.qf.냕냹() + TradingPlatform.BusinessLayer.loc.key(g.qf.냎냣()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.냕넉()) + g.qf.냕낼();
            }
        }

        protected override string LongName
        {
            get
            {
                return g.qf.냕냹() + TradingPlatform.BusinessLayer.loc.key(g.qf.낣났()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.낣낡()) + g.qf.냕냥();
            }
        }

        /// <summary>
        /// Falls back to the base text on a true bar check, otherwise counts ticks between the two
        /// slots.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            double value = base.Series.GetValue(data.BarIndex, 1);
            double value2 = base.Series.GetValue(data.BarIndex, 2);
            TradingPlatform.BusinessLayer.Symbol current = chart.Model.Symbol;
            // CalculateTicks receives slot 2 first and slot 1 second, and the result is formatted
            // as an offset with a null second argument.
            return current.FormatOffset(current.CalculateTicks(value2, value), null);
        }
    }

    /// <summary>
    /// Hidden by default; it shows slot 1 and slot 2 as two formatted prices joined by the
    /// separator from g.qf.넌냷().
    /// </summary>
    internal class HighLowPricesItem : InfoWindowCore.InfoWindowItem
    {
        public HighLowPricesItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
            Visible = false;
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냎냣()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.냕넉());
            }
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낣났()) + g.qf.넌냷() + TradingPlatform.BusinessLayer.loc.key(g.qf.낣낡()) + g.qf.냕냽();
            }
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            double value = base.Series.GetValue(data.BarIndex, 1);
            double value2 = base.Series.GetValue(data.BarIndex, 2);
            TradingPlatform.BusinessLayer.Symbol current = chart.Model.Symbol;
            // Both prices use the chart model's symbol, not base.Symbol (the chart instrument), so
            // their formatting follows that symbol.
            return current.FormatPrice(value) + g.qf.넌냷() + current.FormatPrice(value2);
        }
    }

    /// <summary>
    /// Formats value slot 11 of the series with the chart instrument's price formatting.
    /// </summary>
    internal class SecondaryPriceItem : InfoWindowCore.InfoWindowItem
    {
        public SecondaryPriceItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낰날());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕넉());
            }
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            // The value is formatted without a NaN or default check, unlike the slot 18 and slot
            // 20 items.
            double value = base.Series.GetValue(data.BarIndex, 11);
            return base.Symbol.FormatPrice(value);
        }
    }

    /// <summary>
    /// Reads value slot 2 and formats it through the shared four-argument overload of 낿.
    /// </summary>
    internal class LowPriceItem : InfoWindowCore.InfoWindowItem
    {
        public LowPriceItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낣낡());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕넉());
            }
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            // Slot 2 is passed with the series, the instrument and the chart model, so formatting
            // is decided by that overload.
            return 난.InfoWindowValues.낿(base.Series.GetValue(data.BarIndex, 2), base.Series, base.Symbol, chart.Model);
        }
    }

    /// <summary>
    /// Shows value slot 18 as a quantity of the chart instrument, or the g.qf.낣냔() text when the
    /// slot is NaN or default.
    /// </summary>
    internal class SecondaryQuantityItem : InfoWindowCore.InfoWindowItem
    {
        public SecondaryQuantityItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냎냉());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕낝());
            }
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            double value = base.Series.GetValue(data.BarIndex, 18);
            if (!TradingPlatform.BusinessLayer.Utils.DoubleExtensions.IsNanOrDefault(value))
            {
                // The third argument is always false here, whereas VolumeItem asks the application
                // whether to show lots for the symbol type.
                return base.chart.FormattedValueProvider.FormatQuantity(value, base.Symbol, false);
            }
            return g.qf.낣냔();
        }
    }

    /// <summary>
    /// Reads value slot 0 and formats it through the shared four-argument overload of 낿.
    /// </summary>
    internal class OpenPriceItem : InfoWindowCore.InfoWindowItem
    {
        public OpenPriceItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낭넀());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낭낪());
            }
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            return 난.InfoWindowValues.낿(base.Series.GetValue(data.BarIndex, 0), base.Series, base.Symbol, chart.Model);
        }
    }

    /// <summary>
    /// Shows value slot 21 through the chart's value formatter.
    /// </summary>
    internal class RangeValueItem : InfoWindowCore.InfoWindowItem
    {
        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낣낾());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕낹());
            }
        }

        public RangeValueItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            // The slot is read first and may then be replaced, so the formatter always receives a
            // defined double.
            double value = base.Series.GetValue(data.BarIndex, 21);
            TradingPlatform.BusinessLayer.HistoryAggregationRangeBars historyAggregationRangeBars = chart.Model.Aggregation as TradingPlatform.BusinessLayer.HistoryAggregationRangeBars;
            // For a Futures instrument on range-bar aggregation, the value is forced to 0.0 and
            // formatted as zero rather than hidden; VolumeItem applies the same rule.
            if (chart.Instrument.SymbolType == TradingPlatform.BusinessLayer.SymbolType.Futures && historyAggregationRangeBars != null)
            {
                value = 0.0;
            }
            return base.chart.FormattedValueProvider.FormatValue(value);
        }
    }

    /// <summary>
    /// Shows value slot 13 with zero decimals, abbreviated when the InfoWindowData asks for it.
    /// </summary>
    internal class CountItem : InfoWindowCore.InfoWindowItem
    {
        public CountItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냎냧());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냕내());
            }
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            // The IsAbbreviate flag from data is passed straight through, so one item can render
            // either form depending on the caller.
            return TradingPlatform.BusinessLayer.Utils.DoubleExtensions.Format(base.Series.GetValue(data.BarIndex, 13), 0, data.IsAbbreviate);
        }
    }

    /// <summary>
    /// A header item with HeaderSortIndex 5; it prints the bar's time of day unless the aggregation
    /// makes a time meaningless.
    /// </summary>
    internal class TimeItem : InfoWindowCore.InfoWindowItem, 난.RangesWithHeaderItem
    {
        public TimeItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낒넆());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낧());
            }
        }

        public int HeaderSortIndex
        {
            get
            {
                return 5;
            }
        }

        public bool DrawLabel
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Checks run in a fixed order: weekly or monthly time aggregation first, then the bar
        /// check, then day or year series periods, and only then the time is read.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            // The week and month test applies only when the chart model's aggregation is
            // HistoryAggregationTime; other aggregations skip it.
            TradingPlatform.BusinessLayer.HistoryAggregationTime historyAggregationTime = chart.Model.Aggregation as TradingPlatform.BusinessLayer.HistoryAggregationTime;
            if (historyAggregationTime != null)
            {
                TradingPlatform.BusinessLayer.BasePeriod aggregationBasePeriod = historyAggregationTime.Period.BasePeriod;
                if (aggregationBasePeriod == TradingPlatform.BusinessLayer.BasePeriod.Week || aggregationBasePeriod == TradingPlatform.BusinessLayer.BasePeriod.Month)
                {
                    return g.qf.낣냔();
                }
            }
            // This bar check comes after the aggregation test, so on weekly or monthly charts the
            // g.qf.낣냔() text wins even when the check would be true.
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            TradingPlatform.BusinessLayer.Period? value = base.Series.CashItem?.historicalData.Aggregation.GetPeriod;
            // A null period or Period.TICK1 skips the day and year test and goes straight to time
            // formatting.
            if (value != null && value != TradingPlatform.BusinessLayer.Period.TICK1)
            {
                TradingPlatform.BusinessLayer.BasePeriod basePeriod = value.Value.BasePeriod;
                if (basePeriod == TradingPlatform.BusinessLayer.BasePeriod.Day || basePeriod == TradingPlatform.BusinessLayer.BasePeriod.Year)
                {
                    return g.qf.낣냔();
                }
            }
            long value2 = 0L;
            long num = 0L;
            base.Series.GetTime(data.BarIndex, ref value2, ref num);
            // new DateTime(long) creates a DateTime with Unspecified kind, whereas DateItem builds
            // a Utc DateTime. The conversion to the chart model's time zone receives it as it is.
            return TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedLongTime(TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(new DateTime(value2), chart.Model.CurrentTimeZone));
        }
    }

    /// <summary>
    /// Shows value slot 12 as a quantity, in lots when the application says the symbol type needs
    /// them.
    /// </summary>
    internal class VolumeItem : InfoWindowCore.InfoWindowItem
    {
        public VolumeItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart) : base(chart)
        {
        }

        protected override string LongName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.낒냺());
            }
        }

        protected override string ShortName
        {
            get
            {
                return TradingPlatform.BusinessLayer.loc.key(g.qf.냭낡());
            }
        }

        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, base.Series))
            {
                return base.GetFormattedValue(data);
            }
            double value = base.Series.GetValue(data.BarIndex, 12);
            TradingPlatform.BusinessLayer.HistoryAggregationRangeBars historyAggregationRangeBars = chart.Model.Aggregation as TradingPlatform.BusinessLayer.HistoryAggregationRangeBars;
            // As in RangeValueItem, a Futures instrument on range bars shows zero here rather than
            // the slot value.
            if (chart.Instrument.SymbolType == TradingPlatform.BusinessLayer.SymbolType.Futures && historyAggregationRangeBars != null)
            {
                value = 0.0;
            }
            // NeedDisplayQuantityInLots is asked on every update, so a change in that setting
            // shows up at the next UpdateValue.
            return base.chart.FormattedValueProvider.FormatQuantity(value, base.Symbol, TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(base.Symbol.SymbolType));
        }
    }

    /// <summary>
    /// Shows a VWAP value for the hovered bar's time, taken from the ChartVwapRenderer passed in,
    /// with labels supplied by the creator instead of fixed keys.
    /// </summary>
    internal sealed class VwapItem : InfoWindowCore.InfoWindowItem
    {
        protected override string ShortName
        {
            get
            {
                return this.shortName;
            }
        }

        protected override string LongName
        {
            get
            {
                return this.longName;
            }
        }

        /// <summary>
        /// The two names are stored as given and returned by ShortName and LongName, so they also
        /// become Id and Name.
        /// </summary>
        public VwapItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, TradingPlatform.PresentationLayer.Renderers.Chart.ChartVwapRenderer vwapRenderer, string shortName, string longName) : base(chart)
        {
            this.vwapRenderer = vwapRenderer;
            this.shortName = shortName;
            this.longName = longName;
            // The base constructor already called Localize before this body ran, when shortName
            // and longName were still null. This second call rebuilds both labels from the real
            // names.
            Localize();
        }

        /// <summary>
        /// Takes the bar's first time value as ticks and asks the renderer for a VWAP at that
        /// DateTime.
        /// </summary>
        protected override string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            long value = 0L;
            long num = 0L;
            base.Series.GetTime(data.BarIndex, ref value, ref num);
            double param;
            // When GetVwap returns false, the base text is returned, so bars outside the
            // renderer's data show the default value.
            if (!this.vwapRenderer.GetVwap(new DateTime(value), out param))
            {
                return base.GetFormattedValue(data);
            }
            return base.Symbol.FormatPrice(param);
        }

        private readonly TradingPlatform.PresentationLayer.Renderers.Chart.ChartVwapRenderer vwapRenderer;

        private readonly string shortName;

        private readonly string longName;
    }
}

namespace InfoWindowCore
{
    /// <summary>
    /// Shared base for every info window row: it owns the chart reference, the cached labels and
    /// value, and row and sort positions set by its user.
    /// </summary>
    internal abstract class InfoWindowItem : TradingPlatform.PresentationLayer.Plugins.ILocalizable, TradingPlatform.PresentationLayer.Plugins.IVisualPriority
    {
        protected abstract string ShortName { get; }

        protected abstract string LongName { get; }

        public bool Visible
        {
            get
            {
                return this.visible;
            }
            set
            {
                this.visible = value;
            }
        }

        /// <summary>
        /// Returns the unlocalized LongName, while the explicit IVisualPriority.Id returns a
        /// per-instance GUID, so the Id seen depends on the reference type used.
        /// </summary>
        public string Id
        {
            get
            {
                return this.LongName;
            }
        }

        public bool IsHeaderItem
        {
            get
            {
                // True for types that implement 난.RangesWithHeaderItem, as DateItem and TimeItem do.
                return this is 난.RangesWithHeaderItem;
            }
        }

        public string LocalizedLongLabel
        {
            get
            {
                return this.localizedLongLabel;
            }
            private set
            {
                this.localizedLongLabel = value;
            }
        }

        public string LocalizedShortLabel
        {
            get
            {
                return this.localizedShortLabel;
            }
            private set
            {
                this.localizedShortLabel = value;
            }
        }

        public string FormattedValue
        {
            get
            {
                return this.formattedValue;
            }
            private set
            {
                this.formattedValue = value;
            }
        }

        /// <summary>
        /// Re-read from the chart's main price renderer on each access, so items follow a series
        /// swap without being rebuilt. The explicit cast throws InvalidCastException if that series
        /// is of another type.
        /// </summary>
        protected TradingPlatform.PresentationLayer.Renderers.Chart.ChartCashItemSeries Series
        {
            get
            {
                return (TradingPlatform.PresentationLayer.Renderers.Chart.ChartCashItemSeries)this.chart.mainPriceRenderer.Series;
            }
        }

        /// <summary>
        /// The chart instrument; some items format with chart.Model.Symbol instead, which can
        /// differ from this value.
        /// </summary>
        protected TradingPlatform.BusinessLayer.Symbol Symbol
        {
            get
            {
                return this.chart.Instrument;
            }
        }

        public int SortIndex
        {
            get
            {
                return this.sortIndex;
            }
            set
            {
                this.sortIndex = value;
            }
        }

        public int RowIndex
        {
            get
            {
                return this.rowIndex;
            }
            set
            {
                this.rowIndex = value;
            }
        }

        public string Name
        {
            get
            {
                return this.LongName;
            }
        }

        /// <summary>
        /// The GUID is created once in the constructor, so it stays fixed for the item's lifetime
        /// and differs between instances with equal names.
        /// </summary>
        string TradingPlatform.PresentationLayer.Plugins.IVisualPriority.Id
        {
            get
            {
                return this.visualPriorityId;
            }
        }

        /// <summary>
        /// Sets Visible to true, then calls the virtual Localize. Overrides of LongName and
        /// ShortName therefore run before the derived constructor body, which is why VwapItem calls
        /// Localize again.
        /// </summary>
        protected InfoWindowItem(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
        {
            this.chart = chart;
            Visible = true;
            this.visualPriorityId = Guid.NewGuid().ToString();
            Localize();
        }

        /// <summary>
        /// Long labels are returned as cached. Short labels get the g.qf.냬낶() suffix appended on
        /// each call.
        /// </summary>
        public string GetLabel(bool isShort)
        {
            if (!isShort)
            {
                return LocalizedLongLabel;
            }
            return LocalizedShortLabel + g.qf.냬낶();
        }

        /// <summary>
        /// Overwrites the cached FormattedValue each time it is called. Callers read FormattedValue
        /// after this, and it is null before the first call.
        /// </summary>
        public void UpdateValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            FormattedValue = this.GetFormattedValue(data);
        }

        /// <summary>
        /// Default value text from g.qf.낣냔(), returned when an override takes the fallback path.
        /// </summary>
        protected virtual string GetFormattedValue(TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow.InfoWindowData data)
        {
            return g.qf.낣냔();
        }

        /// <summary>
        /// Public and virtual, so labels can be rebuilt after a language change. Both labels pass
        /// through loc.@_ with the same g.qf.너냎() argument.
        /// </summary>
        public virtual void Localize()
        {
            LocalizedLongLabel = TradingPlatform.BusinessLayer.loc.@_(LongName, null, g.qf.너냎());
            LocalizedShortLabel = TradingPlatform.BusinessLayer.loc.@_(ShortName, null, g.qf.너냎());
        }

        public const string EmptyValue = "---";

        private bool visible;

        private string localizedLongLabel;

        private string localizedShortLabel;

        private string formattedValue;

        /// <summary>
        /// Set once in the constructor and used by subclasses for the model, instrument, time
        /// conversion and formatters.
        /// </summary>
        protected readonly TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart;

        private int sortIndex;

        private int rowIndex;

        private readonly string visualPriorityId;
    }
}
