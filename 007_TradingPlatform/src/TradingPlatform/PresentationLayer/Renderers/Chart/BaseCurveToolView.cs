/*
 * Base for tools drawn as a curve through extra points stored after the tool's first PointLevel
 * points. UpdateScreenPoints first serves a pending ForceUpdateAdditionalPoints request by calling
 * UpdateAdditionalPoints with index -1. It then refreshes the screen points and maps each extra
 * point to screen space in lastCurvePoints, which IsSelectCheck tests segment by segment against
 * the pointer.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System.Collections.Generic;
    using System.Drawing;
    using System.Security;
    using 난;
    using 낼;
    using TradingPlatform.BusinessLayer;

    public partial class BaseCurveToolView : ToolView
    {
        /// <summary>
        /// Screen-space curve from the last full UpdateScreenPoints. It is null before the first
        /// one and empty when PointLevel is 0.
        /// </summary>
        protected List<PointF> lastCurvePoints;

        public BaseCurveToolView(DataCacheTool tool) : base(tool)
        {
        }

        public override void UpdateScreenPoints(ChartWindow ww, ChartCashItemSeries cashItemSeries = null)
        {
            // Nothing is updated while either scale is zero, and the previous curve stays.
            if (ww.YScale == 0.0 || ww.XScale == 0.0)
            {
                return;
            }
            this.currentScreenRect = ww.ClientRectangle;
            if (dataCacheTool.ForceUpdateAdditionalPoints)
            {
                // The flag is cleared before the rebuild, so each request triggers one rebuild.
                dataCacheTool.ForceUpdateAdditionalPoints = false;
                this.UpdateAdditionalPoints(ww, -1, cashItemSeries);
            }
            base.UpdateScreenPointsALL(ww, cashItemSeries, false);
            ChartCashItemSeriesDataType chartCashSeriesDataType = ChartCashItemSeriesDataType.Absolute;
            if (cashItemSeries != null && cashItemSeries.settings != null)
            {
                chartCashSeriesDataType = cashItemSeries.settings.DataType;
            }
            List<PointF> list = new List<PointF>();
            if (dataCacheTool?.PointLevel > 0)
            {
                // Points is read at the same index as screenPoints, starting at PointLevel.
                for (int i = dataCacheTool.PointLevel; i < screenPoints.Length; i++)
                {
                    float screenX = (float)ww.PointsConverter.GetScreenX(dataCacheTool.Points[i][0], null);
                    float num = 0f;
                    // Stored Y values are in data units. Relative and Log series pass them through
                    // their converter's Calculate before mapping to the screen.
                    switch (chartCashSeriesDataType)
                    {
                        case ChartCashItemSeriesDataType.Absolute:
                            num = (float)ww.PointsConverter.GetScreenY(dataCacheTool.Points[i][1]);
                            break;
                        case ChartCashItemSeriesDataType.Relative:
                            num = (float)ww.PointsConverter.GetScreenY(cashItemSeries.settings.relativeDataConverter.Calculate(dataCacheTool.Points[i][1]));
                            break;
                        case ChartCashItemSeriesDataType.Log:
                            num = (float)ww.PointsConverter.GetScreenY(cashItemSeries.settings.logDataConverter.Calculate(dataCacheTool.Points[i][1]));
                            break;
                    }
                    list.Add(new PointF(screenX, num));
                }
            }
            this.lastCurvePoints = list;
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            try
            {
                if (this.lastCurvePoints != null)
                {
                    for (int i = 1; i < this.lastCurvePoints.Count; i++)
                    {
                        // The squared distance from the pointer to each consecutive segment is
                        // compared with HitTestSize. Errors are ignored, and the base test
                        // decides.
                        if (ChartMath.CalcDistanceSqrFromPointToSection(this.lastCurvePoints[i - 1], this.lastCurvePoints[i], x, y) <= dataCacheTool.HitTestSize)
                        {
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }
            return base.IsSelectCheck(x, y, screenRect);
        }
    }
}
