/*
 * With two or more points, sets XScale so the first and last points span the window width; for
 * example, 600 px over 31 points gives 20 px per point.
 */
using System.Drawing;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  public class ChartPriceAutoScaleRenderer : ChartBaseRenderer
  {
    public override void Draw(
      Graphics gr,
      ChartWindow window,
      ChartWindowsContainerBase windowsContainer,
      object advParams = null)
    {
      if (this.Series == null || this.Series.Count <= 1)
        return;
      window.XScale = (double) window.Rectangle.Width / (double) (this.Series.Count - 1);
    }
  }
}
