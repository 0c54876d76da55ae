/*
 * Holds the font, pens and number formats for numeric chart scales. Three format strings, for X, Y
 * and overlay Y, are built with precision 4 and chosen by GetFormat. The GridPriceHL color and
 * width setters write into the shared pen so it stays in step. Setting PriceScaleFont also sets
 * PlateFont. ThemeChanged reapplies theme colours only while Utils.ResetLayouts is set.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  public class ChartNumberScaleRendererSettings : ChartBaseScaleRendererSettings
  {
    public string StringFormatX = FormatStringGenerator.GetFormatWithPrecision(4, g.qf.냐());
    public string StringFormatY = FormatStringGenerator.GetFormatWithPrecision(4, g.qf.냐());
    public string StringFormatOverlayY = FormatStringGenerator.GetFormatWithPrecision(4, g.qf.냐());
    /// <summary>
    /// Read from the selected theme when an instance is built, so Application.Instance.Themes must
    /// exist by then.
    /// </summary>
    protected Color gridPriceHLColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
    private int gridPriceHLWidth = 1;
    /// <summary>
    /// A Pen starts 1 wide, which matches the initial gridPriceHLWidth.
    /// </summary>
    public Pen gridPriceHLPen = Utils.ProcessPen(new Pen(Application.Instance.Themes.SelectedTheme.MiddleBackColor), LineStyle.Dot);
    private Font priceScaleFont = new Font(g.qf.낒넏(), 10f, GraphicsUnit.Pixel);

    public Color GridPriceHLColor
    {
      get => this.gridPriceHLColor;
      set
      {
        this.gridPriceHLColor = value;
        // Changes the existing Pen in place, so anyone holding gridPriceHLPen sees the new colour.
        this.gridPriceHLPen.Color = this.gridPriceHLColor;
      }
    }

    public int GridPriceHLWidth
    {
      get => this.gridPriceHLWidth;
      set
      {
        this.gridPriceHLWidth = value;
        this.gridPriceHLPen.Width = (float) this.gridPriceHLWidth;
      }
    }

    public Font PriceScaleFont
    {
      get => this.priceScaleFont;
      set
      {
        this.priceScaleFont = value;
        // Keeps PlateFont the same as the scale font.
        this.PlateFont = value;
      }
    }

    public string GetFormat(AxisTypes axis)
    {
      switch (axis)
      {
        case AxisTypes.AxisX:
          return this.StringFormatX;
        case AxisTypes.AxisY:
          return this.StringFormatY;
        case AxisTypes.AxisOverlayY:
          return this.StringFormatOverlayY;
        default:
          // Axis values not listed above fall back to the Y format.
          return this.StringFormatY;
      }
    }

    public override void ThemeChanged(bool applyToTable)
    {
      base.ThemeChanged(applyToTable);
      // The base handler always runs; only the colour resets below depend on the flag.
      if (!Utils.ResetLayouts)
        return;
      this.ScaleAxisColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
      this.ScaleBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
      this.ScaleTextColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
      this.ScaleGridColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
      // Set through the property so the pen colour follows.
      this.GridPriceHLColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
    }
  }
}
