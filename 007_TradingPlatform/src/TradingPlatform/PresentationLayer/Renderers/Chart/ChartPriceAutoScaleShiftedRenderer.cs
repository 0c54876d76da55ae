/*
 * Sets XScale so that Count equal slots fill the window width, for example 600 px over 30 points
 * gives 20; it does nothing when UseInAutoScale is off or there are no points.
 */
using System.Drawing;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  public class ChartPriceAutoScaleShiftedRenderer : ChartPriceAutoScaleRenderer
  {
    public override void Draw(
      Graphics gr,
      ChartWindow window,
      ChartWindowsContainerBase windowsContainer,
      object advParams = null)
    {
      if (!this.UseInAutoScale || this.Series == null || this.Series.Count == 0)
        return;
      window.XScale = (double) window.Rectangle.Width / (double) this.Series.Count;
    }
  }
}
