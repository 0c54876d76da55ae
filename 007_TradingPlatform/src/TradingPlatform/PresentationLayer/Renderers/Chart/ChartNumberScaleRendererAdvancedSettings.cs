/*
 * Adds no members and behaves just like ChartNumberScaleRendererSettings.
 */
#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  public class ChartNumberScaleRendererAdvancedSettings : ChartNumberScaleRendererSettings
  {
  }
}
