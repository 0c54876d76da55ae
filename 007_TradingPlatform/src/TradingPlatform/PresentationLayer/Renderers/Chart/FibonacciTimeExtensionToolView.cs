/*
 * Draws a Fibonacci time extension using the same level logic as the expansion view. The span
 * still comes from anchors 0 and 1, but levels are measured from anchor 2's x, and the trend line
 * continues from anchor 1 to anchor 2.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class FibonacciTimeExtensionToolView : FibonacciTimeExpansionToolView
{
    public override string Title
    {
        get
        {
            return DrawingType.FibonacciTimeExtension.GetDescription();
        }
    }

    public FibonacciTimeExtensionToolView(DataCacheTool dcTool)
        : base(dcTool)
    {
    }

    /// <summary>
    /// Example: anchors at x 100, 300 and 500 with level 50 put the line at 500 + 200 * 0.5 = 600.
    /// </summary>
    protected override int StartScreenPointX => screenPoints[2][0];

    protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
    {
        BaseFibonacciDataCacheTool baseFibonacciDataCacheTool = dataCacheTool as BaseFibonacciDataCacheTool;
        if (baseFibonacciDataCacheTool == null || baseFibonacciDataCacheTool.TrendLineShowed)
        {
            base.DrawGeneralLines(gr, ww);
            // The second segment is drawn only after the base segment and under the same
            // TrendLineShowed condition.
            DrawGeneralLineWithRay(gr, ww, screenPoints[1][0], screenPoints[1][1], screenPoints[2][0], screenPoints[2][1], dataCacheTool.RayType);
        }
    }
}
