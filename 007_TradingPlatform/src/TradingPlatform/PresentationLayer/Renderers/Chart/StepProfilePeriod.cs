/*
 * Periods a step profile can be built over, from a minute up to a month, each with a Description
 * for display.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum StepProfilePeriod
    {
        [Description("Minute")]
        Minute,

        [Description("Hour")]
        Hour,

        [Description("Day")]
        Day,

        [Description("Week")]
        Week,

        [Description("Month")]
        Month
    }
}
