/*
 * Pairs a level-one value with its formatted text; both are fixed in the constructor and are
 * read-only afterwards, since the setters are private.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Level1Bar;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Level1Bar
{
  public class ToolbarRendererLevel1DataItem
  {
    public object Value { get; private set; }

    public string FormatedValue { get; private set; }

    public ToolbarRendererLevel1DataItem(object value, string formatedValue)
    {
      this.Value = value;
      this.FormatedValue = formatedValue;
    }
  }
}
