/*
 * Two-point line drawing with an optional angle: the getter returns 0.0 until a value has been
 * assigned, and NoAngle reports whether one has been.
 */
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class LineAngleDataCacheTool : LineDataCacheTool
    {
        public override DrawingType Type => DrawingType.LineAngle;

        private double? angle;

        public LineAngleDataCacheTool()
        {
            InitPoints(2);
        }

        public double Angle
        {
            get
            {
                if (!angle.HasValue)
                {
                    return 0.0;
                }

                return angle.Value;
            }
            set
            {
                // C# % keeps the sign of the left operand, so 370 becomes 10, 720 becomes 0 and
                // -30 stays -30.
                angle = value % 360.0;
            }
        }

        public bool NoAngle => angle.HasValue;
    }
}
