/*
 * A vertical scale that draws labels only, formats them with the overlay Y format, and reads
 * values from its own Window field.
 */
using System.Drawing;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  public class ChartNumberVerticalScaleOverlayRenderer : ChartNumberVerticalScaleRenderer
  {
    public ChartNumberVerticalScaleOverlayRenderer(ChartNumberScaleRendererSettings settings)
      : base(settings)
    {
    }

    public override void Draw(
      Graphics gr,
      ChartWindow window,
      ChartWindowsContainerBase windowsContainer,
      object advParams = null)
    {
      // Ignores the window argument; the base Draw reads this.Window, so that field must be set
      // first.
      base.Draw(gr, this.Window, windowsContainer, advParams);
    }

    /// <summary>
    /// Left empty, so no grid lines or tick marks are drawn.
    /// </summary>
    protected override void DrawLines(
      Graphics gr,
      Rectangle scaleRect,
      Rectangle windowClientRect,
      float ty)
    {
    }

    protected override string FormatValue(double value, AxisTypes axis = AxisTypes.AxisY)
    {
      // The axis argument is always replaced with AxisOverlayY.
      return base.FormatValue(value, AxisTypes.AxisOverlayY);
    }
  }
}
