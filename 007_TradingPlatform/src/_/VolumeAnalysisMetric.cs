/*
 * Base for bar range metrics that read volume analysis data. It adds a readiness check that
 * subclasses call before looping over bars.
 */
namespace 넎
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    abstract class VolumeAnalysisMetric : 냣.BarRangeMetric
    {
        protected VolumeAnalysisMetric(냣.RulerDefinition tool)

            : base(tool)
        {
        }

        /// <summary>
        /// <see langword="false"/> if caller should return <paramref name="message"/>.
        /// </summary>
        private protected bool IsVolumeAnalysisReady(HistoricalData historicalData, out string message)
        {
            message = null;
            // Two cases are not ready: no calculation progress object at all, or progress in the
            // Error state, and each sets its own message from g.qf. Any other state counts as
            // ready.
            if (historicalData.VolumeAnalysisCalculationProgress == null)
            {
                message = g.qf.넄냺();

                return false;
            }
            else if (historicalData.VolumeAnalysisCalculationProgress?.State == VolumeAnalysisCalculationState.Error)
            {
                message = g.qf.넄낳();

                return false;
            }

            return true;
        }
    }
}
