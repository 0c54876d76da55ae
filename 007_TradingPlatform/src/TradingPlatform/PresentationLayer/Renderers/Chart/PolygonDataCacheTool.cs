namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using global::TradingPlatform.BusinessLayer.Chart;
    using System;

    /// <summary>
    /// Polygon tool (converted to the internal datacachetool to easy modifications)
    /// </summary>
    public class PolygonDataCacheTool : FillableDataCacheTool
    {
        #region Properties

        /// <inheritdoc />
        public override DrawingType Type => DrawingType.Polygon;

        /// <inheritdoc/>
        public PolygonDataCacheTool():base()
        {
            // A polygon starts with three points, the minimum count, and can grow without a limit.
            InitPoints(3);
        }

        /// <inheritdoc />
        public override int MaxPointsCount => int.MaxValue;

        /// <inheritdoc />
        public override int MinPointsCount => 3;

        #endregion Properties
    }
}
