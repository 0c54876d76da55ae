/*
 * Shows the time span between the ruler's two time points. The absolute tick difference gives the
 * same result whichever way the ruler was dragged, and the span is formatted with all of its time
 * parts.
 */
namespace 냣
{
    using System;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    class TimeRiskDistance : RulerMetric
    {
        protected override string LabelText => nameof(TimeRiskDistance);

        public TimeRiskDistance(RulerDefinition tool) : base(tool) { }

        protected override string 낿(너.MeasureData measure)
        {
            return ChartUtils.ToTimeSpanString(TimeSpan.FromTicks(Math.Abs(measure.TimeTicks.From - measure.TimeTicks.To)), TimeSpanFormat.All);
        }
    }
}
