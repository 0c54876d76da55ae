/*
 * Supplies an overlay's legend plate: the overlay symbol's name, or a localized default, and one
 * value line. That line shows the close price at the hovered bar in the overlay's series, drawn
 * with the overlay's plate brush. Hover mirrors the overlay's selection. Selected compares this
 * overlay with the chart's active overlay, and any assignment, true or false, makes this overlay
 * both focused and active.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

// ReSharper disable once CheckNamespace

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public sealed class PlateOverlay : 
  PlateBase,
  IThemeChanged
{
  private ChartOverlay _chartOverlay;

  public ChartOverlay ChartOverlay { get => this._chartOverlay; private set => this._chartOverlay = value; }

  public override bool Hover { get => this.ChartOverlay.Selected; set => this.ChartOverlay.Selected = value; }

  public override bool Selected
  {
    get => this.ChartOverlay.Chart.ActiveOverlay == this.ChartOverlay;

    set => this.ChartOverlay.Chart.FocusedOverlay = this.ChartOverlay.Chart.ActiveOverlay = this.ChartOverlay;
  }

  public PlateOverlay(ChartOverlay chartOverlay)
  {
    this.ChartOverlay = chartOverlay;
  }

  protected override string getTextName()
  {
    if (this.ChartOverlay.Symbol != null)
      return this.ChartOverlay.Symbol.Name;
    return loc._("Chart ");
  }

  protected override string getTextValue(
    int lastMouseHoverBarIndex,
    int lineNumber,
    ChartCashItemSeriesSettings seriesSettings = null)
  {
    if (!this.ChartOverlay.Allowed)
      return "Overlay data not allowed";
    // Without a series there is nothing to show, so an empty value is returned, which Draw skips.
    if (this.ChartOverlay.MainPriceRenderer.Series == null)
      return string.Empty;
    if (lastMouseHoverBarIndex < 0)
      return EmulatorBasedHelper.StringsHelper.PanelEmptyData();
    if (!this.ChartOverlay.IsValid)
      return EmulatorBasedHelper.StringsHelper.PanelEmptyData();
    var value = ((ChartOverlaySeries) this.ChartOverlay.MainPriceRenderer.Series).CashItem[lastMouseHoverBarIndex][PriceType.Close];
    // A magnitude equal to this constant, or NaN, shows as zero.
    if (System.Math.Abs(value) == 2.147483647E+09 || double.IsNaN(value))
      value = 0.0d;
    if (this.ChartOverlay.Symbol != null)
    {
      string str;
      // Relative mode shows a two-decimal percentage and depends only on the passed settings, not
      // on the window; otherwise the symbol formats the price.
      if ((seriesSettings?.DataType ?? ChartCashItemSeriesDataType.Regular) == ChartCashItemSeriesDataType.Relative)
      {
        var dbl = seriesSettings.relativeDataConverter.Calculate(value);
        str = dbl.ToString("F2") + " %";
      }
      else
        str = this.ChartOverlay.Symbol.FormatPrice(value);
      return str;
    }
    // Without a symbol there is no price format, so five decimals are used.
    return value.ToString("F5");
  }

  protected override SolidBrush getBrush(int lineNumber)
  {
    return this.ChartOverlay.PlateValueBrush;
  }

  protected override int getLinesCount() => 1;

  public override void Dispose()
  {
    this.ChartOverlay = null;
  }
}
