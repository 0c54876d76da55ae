using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Line with angles and prices. This is an angled line with equal magnitudes of numbers on each of its axes.
    /// </summary>
    public class LineAngleToolView : LineToolView
    {

        /// <summary>
        /// Constructs a graphical representation of a LineAngle object.
        /// </summary>
        /// <param name="dcTool">DataCacheTool</param>
        public LineAngleToolView(DataCacheTool dcTool) : base(dcTool)
        {
        }

        /// <inheritdoc />
        public override void UpdateScreenPoints(ChartWindow ww, ChartCashItemSeries cashItemSeries = null)
        {
            // Unless NoAngle is set, the second point is recomputed from the first and the angle,
            // in degrees, before the base conversion to screen points.
            var tool = (LineAngleDataCacheTool)dataCacheTool;

            if (!tool.NoAngle)
            {
                double[] newPoints = { screenPoints[0][0], screenPoints[0][1] };
                double angle = tool.Angle * System.Math.PI / 180;
                // Angle keeps the sign it was set with; a negative one is read as its positive
                // equivalent, so -90 points down as 270 does.
                double degrees = (tool.Angle + 360) % 360;
                // Right angles avoid Tan, which is undefined at 90 and 270. Horizontal angles step
                // 1000 pixels sideways, 90 snaps to the top edge and 180 to the left edge.
                if ((tool.Angle % 90) == 0)
                {

                    switch ((int)degrees)
                    {
                        case 0:
                            newPoints[0] += 1000;
                            break;
                        case 90:
                            newPoints[1] = 0;
                            break;
                        case 180:
                            newPoints[0] = 0;
                            break;
                        case 270:
                            newPoints[1] += 1000;
                            break;

                    }
                    newPoints[0] = ww.PointsConverter.GetDataX(newPoints[0]);
                    newPoints[1] = ww.PointsConverter.GetDataY(newPoints[1]);
                }
                else
                {
                    // Start with a 100-pixel step, halving it while the converted data point has a
                    // negative coordinate, down to a step of 1; the last result is kept even if
                    // still negative.
                    double k = 100;
                    double[] sum = new double[2];
                    do
                    {
                        sum[0] = newPoints[0];
                        sum[1] = newPoints[1];

                        // Between 90 and 270 degrees the line points left, so X decreases; screen
                        // Y grows downward, hence the sign flips on the Tan term.
                        if (degrees > 90 && degrees < 270)
                        {
                            sum[0] -= k;
                            sum[1] += k * Math.Tan(angle);
                        }
                        else
                        {
                            sum[0] += k;
                            sum[1] -= k * Math.Tan(angle);
                        }
                        sum[0] = ww.PointsConverter.GetDataX(sum[0]);
                        sum[1] = ww.PointsConverter.GetDataY(sum[1]);
                        k /= 2;
                    } while ((sum[0] < 0 || sum[1] < 0) && k >= 1);

                    newPoints = sum;
                }

                tool.Points[1][0] = newPoints[0];
                tool.Points[1][1] = newPoints[1];
            }

            base.UpdateScreenPoints(ww, cashItemSeries);
        }
    }
}
