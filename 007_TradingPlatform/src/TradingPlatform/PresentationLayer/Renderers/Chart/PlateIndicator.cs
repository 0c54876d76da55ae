/*
 * Supplies an indicator's legend plate: its short name, then, for each line series, the value at
 * the hovered bar, or status text while the indicator is still calculating. Hover reads and writes
 * the renderer's selection, while Selected is always false and ignores assignments. One brush per
 * line series is built from the series colours, with violet in place of empty or transparent
 * colours. The indicator wrapper is looked up lazily and cached until PTLIndicator is reassigned.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

// ReSharper disable once CheckNamespace
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public sealed class PlateIndicator : PlateBase
{
  public ChartIndicatorRenderer Renderer;
  private Indicator _pTLIndicator;
  private IndicatorWrapper _pTLIndicatorWrapper;
  private readonly List<SolidBrush> _brushes;

  public override bool Hover { get => this.Renderer.Selected; set => this.Renderer.Selected = value; }
  public override bool Selected { get => false; set { } }

  /// <summary>
  /// Setting the indicator drops the cached wrapper, so the next value lookup fetches the wrapper
  /// for the new indicator.
  /// </summary>
  public Indicator PTLIndicator
  {
    get => this._pTLIndicator;

    set
    {
      this._pTLIndicator = value;
      this._pTLIndicatorWrapper = null;
    }
  }

  public PlateIndicator(ChartIndicatorRenderer renderer)
  {
    this.Renderer = renderer;
    this.PTLIndicator = renderer.Indicator;
    this._brushes = new List<SolidBrush>();

    for (var index = 0; index < this.PTLIndicator.LinesSeries.Length; ++index)
    {
      var color = this.PTLIndicator.LinesSeries[index].Color;

      if (color.IsEmpty || color == Color.Transparent)
        color = Color.Violet;

      this._brushes.Add(new SolidBrush(color));
    }
  }

  public override void Dispose()
  {
    this.Renderer = null;
    this.PTLIndicator = null;
  }

  protected override string getTextName()
  {
    return this.PTLIndicator.ShortName;
  }

  protected override string getTextValue(int lastMouseHoverBarIndex, int lineNumber,
    ChartCashItemSeriesSettings seriesSettings = null)
  {
    if (!this.Renderer.Allowed)
      return "Indicator data not allowed";
    if (lineNumber >= this.PTLIndicator.LinesSeries.Length)
      return EmulatorBasedHelper.StringsHelper.PanelEmptyData();
    if (!this.PTLIndicator.LinesSeries[lineNumber].Visible)
      return string.Empty;

    // The wrapper is fetched once and cached; if it cannot be found, the placeholder is returned
    // and the lookup is retried on the next call.
    if (this._pTLIndicatorWrapper == null && !this.Renderer.TryGetIndicatorWrapper(this.PTLIndicator, out _pTLIndicatorWrapper)) return EmulatorBasedHelper.StringsHelper.PanelEmptyData();

    switch (this._pTLIndicatorWrapper.Status)
    {
      case IndicatorStatus.Unknown:
        return "Calculating";
      case IndicatorStatus.Calculating:
        return $"Calculating {this._pTLIndicatorWrapper?.CalculatingProgress}%";
      default:
        if (lastMouseHoverBarIndex < 0)
          return EmulatorBasedHelper.StringsHelper.PanelEmptyData();
        var value = this.PTLIndicator.GetValue(lastMouseHoverBarIndex, lineNumber);
        // Values whose magnitude equals this constant, and NaN, are shown as zero.
        if (System.Math.Abs(value) == 2.147483647E+09 || double.IsNaN(value))
          value = 0.0d;
        string str;
        // Digits from 0 to 8 are used as given, so 1.23456 with 3 digits shows 1.235. Outside that
        // range, the value is shown as a two-decimal percentage only when settings are given, the
        // indicator is in window 0 and the series is relative; otherwise it gets five decimals.
        if (this.PTLIndicator.Digits >= 0 && this.PTLIndicator.Digits <= 8)
          str = value.ToString($"F{this.PTLIndicator.Digits}");
        else
        {
          if ((seriesSettings != null && this.Renderer.WindowsNumber == 0 ? seriesSettings.DataType : ChartCashItemSeriesDataType.Regular) == ChartCashItemSeriesDataType.Relative)
          {
            var dbl = seriesSettings.relativeDataConverter.Calculate(value);
            str = dbl.ToString("F2") + " %";
          }
          else
            str = value.ToString("F5");
        }
        return str;
    }
  }

  protected override SolidBrush getBrush(int lineNumber)
  {
    if (lineNumber >= this.PTLIndicator.LinesSeries.Length)
      return null;
    // The brush is replaced whenever the series colour no longer matches it, so colour edits show
    // on the next draw.
    if (this.PTLIndicator.LinesSeries[lineNumber].Color != this._brushes[lineNumber].Color)
      this._brushes[lineNumber] = new SolidBrush(this.PTLIndicator.LinesSeries[lineNumber].Color);
    return this._brushes[lineNumber];
  }

  /// <summary>
  /// When data is not allowed, a single line is reported, and it carries the not-allowed message.
  /// </summary>
  protected override int getLinesCount()
  {
    if (!this.Renderer.Allowed)
      return 1;
    return this.PTLIndicator.LinesSeries.Length;
  }
}
