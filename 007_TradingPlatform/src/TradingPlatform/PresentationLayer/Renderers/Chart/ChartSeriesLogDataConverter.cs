/*
 * Maps series values onto a logarithmic scale relative to BasisValue, and Revert undoes Calculate
 * by raising LogBase to the value and multiplying by BasisValue.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartSeriesLogDataConverter : ChartSeriesDataConverter
    {
        public double LogBase = 2.71;

        public override double Calculate(double originalValue)
        {
            // A zero input is nudged to a tiny positive number so the ratio passed to Log is not
            // zero; reverting it gives back that tiny number, not zero.
            if (originalValue == 0)
                originalValue = 0.0000001;
            return System.Math.Log(originalValue / BasisValue, LogBase);
        }

        public override double Revert(double value)
        {
            return System.Math.Pow(LogBase, value) * BasisValue;
        }
    }
}
