/*
 * Defines a three-point ellipse drawing whose Scale ties the third point to the first two.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class EllipseDataCacheTool : FillableDataCacheTool
    {
        public override TradingPlatform.BusinessLayer.Chart.DrawingType Type => TradingPlatform.BusinessLayer.Chart.DrawingType.Ellipse;
        /// <summary>
        /// Scale is the length from point 0 to point 1, divided by twice the distance from point 2
        /// to that segment's midpoint. For example, points (0,0), (4,0) and (2,1) give a length of
        /// 4, a distance of 1 and a Scale of 2.
        /// </summary>
        public double Scale
        {
            get
            {
                return Math.Sqrt(
                            (Math.Pow(Points[1][0] - Points[0][0], 2) + Math.Pow(Points[1][1] - Points[0][1], 2)) / (Math.Pow(Points[2][0] - (Points[0][0] + Points[1][0]) / 2, 2) + Math.Pow(Points[2][1] - (Points[0][1] + Points[1][1]) / 2, 2))) /
                        2;
            }
            // Places point 2 on the perpendicular through the midpoint, at distance
            // length/(2·value) and on the side where its Y offset is positive, so that reading
            // Scale returns value. With (0,0), (4,0) and a value of 2, point 2 becomes (2,1).
            set
            {
                double num = num = Points[1][0] - Points[0][0];
                double num2 = Points[1][1] - Points[0][1];
                double num3 = Math.Sqrt((num * num + num2 * num2) / (4.0 * value * value * (1.0 + num2 * num2 / num / num)));
                double num4 = (0.0 - num2) * num3 / num;
                Points[2][0] = num4 + (Points[0][0] + Points[1][0]) / 2.0;
                Points[2][1] = num3 + (Points[0][1] + Points[1][1]) / 2.0;
            }
        }

        public EllipseDataCacheTool()
        {
            InitPoints(84);
        }
        /// <inheritdoc />
        public override int MinPointsCount => 3;

        /// <inheritdoc />
        public override int MaxPointsCount => 3;

        /// <inheritdoc />
        public override int AdditionalPointsCount => 80;
    }
}
