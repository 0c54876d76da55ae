/*
 * Draws a horizontal line across a depth-of-market view at a center price taken from the model,
 * rounded to a custom tick size when the model uses one. The center is recomputed when the model
 * raises NeedCentering, when the line is switched on with no price yet, and on every draw in
 * auto-centering mode. The pen is rebuilt whenever the options object is replaced, including on
 * theme changes. Dispose detaches the line from the model's event.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 냣
{
  internal class DomCenterPriceLine : IThemeChanged, ICustomizable, IDisposable
  {
    private bool? visible;
    private Rectangle controlBounds;
    private LineOptions lineOption;
    private Pen linePen;
    private readonly DOMDataModelBase model;
    private double linePrice;
    private double centerPrice;

    public bool Visible
    {
      get => this.visible.GetValueOrDefault();
      set
      {
        // Repeated assignments of the same value are skipped, but the first assignment always runs
        // because the field starts as null. Turning the line on computes a full center if none
        // exists yet; otherwise it only re-rounds the existing center.
        bool? nullable = this.visible;
        bool flag = value;
        if (nullable.GetValueOrDefault() == flag && nullable.HasValue)
          return;
        this.visible = new bool?(value);
        this.LineOption.Enabled = value;
        if (!value)
          return;
        if (this.centerPrice == 0.0)
          this.RecalculateCenterPrice();
        else
          this.ApplyTickSize();
      }
    }

    public Rectangle ControlBounds
    {
      get => this.controlBounds;
      set => this.controlBounds = value;
    }

    public LineOptions LineOption
    {
      get => this.lineOption;
      private set
      {
        this.lineOption = value;
        // A null option keeps the previous pen, which Dispose relies on to release it after
        // clearing the options.
        if (value == null)
          return;
        this.linePen = Utils.ProcessPen(value.Color, value.Width, value.LineStyle);
      }
    }

    public DomCenterPriceLine(DOMDataModelBase model)
    {
      this.model = model;
      this.LineOption = new LineOptions()
      {
        Enabled = false,
        LineStyle = LineStyle.Solid,
        WithCheckBox = true,
        Width = 1
      };
      this.model.NeedCentering += new Action(this.RecalculateCenterPrice);
    }

    internal void Draw(Graphics graphics)
    {
      if (!this.Visible || this.model.HasNoData || this.ControlBounds.Height == 0)
        return;
      if (this.model.AutoCenteringMode == AutoCenteringMode.AutoCentering)
        this.RecalculateCenterPrice();
      if (this.model.Tick_Top < this.linePrice)
        return;
      int num1 = this.model.PriceToIndex(this.linePrice);
      // Index 0 counts only when the price equals Tick_Top. Otherwise, with a collapsed spread and
      // the price strictly between bid and ask, the line snaps to the ask's row. In every other
      // case nothing is drawn.
      if (num1 == 0)
      {
        if (this.model.CollapseSpread && this.model.CurrentAsk > this.linePrice && this.model.CurrentBid < this.linePrice)
          num1 = this.model.PriceToIndex(this.model.CurrentAsk);
        else if (this.model.Tick_Top != this.linePrice)
          return;
      }
      // The line sits on the lower edge of its row. With Top 10, index 2 and a 20-pixel row, y =
      // 10 + 3 * 20 = 70. Lines below Bottom are skipped.
      int num2 = num1 + 1;
      int y = this.ControlBounds.Top + num2 * this.model.Tick_HeightPixel;
      if (y > this.ControlBounds.Bottom)
        return;
      graphics.DrawLine(this.linePen, this.ControlBounds.X, y, this.ControlBounds.Right, y);
    }

    internal void RecalculateCenterPrice()
    {
      Symbol symbol = this.model.Symbol;
      // Both prices stay untouched when there is no symbol or when its state is not the enum's
      // default value.
      if (symbol == null || symbol.State != default (BusinessObjectState))
        return;
      this.centerPrice = this.model.GetCenterPrice();
      this.ApplyTickSize();
    }

    internal void ApplyTickSize()
    {
      if (this.model.UseCustomTickSize && this.model.Symbol != null)
        this.linePrice = this.model.Symbol.RoundPriceToTickSize(this.centerPrice, this.model.CustomTickSize);
      else
        this.linePrice = this.centerPrice;
    }

    public void OnThemeChanged()
    {
      // Replacing the whole object, rather than editing Color, makes the setter rebuild the pen in
      // the theme's warning color.
      this.LineOption = new LineOptions()
      {
        Enabled = this.Visible,
        WithCheckBox = this.LineOption.WithCheckBox,
        Color = Application.Instance.Themes.SelectedTheme.WarningColor,
        LineStyle = this.LineOption.LineStyle,
        Width = this.LineOption.Width
      };
    }

    public IList<SettingItem> Settings
    {
      get => (IList<SettingItem>) new List<SettingItem>()
      {
        (SettingItem) new SettingItemLineOptions(g.qf.냣냬(), this.lineOption, 30)
        {
          Text = loc._(g.qf.냣납(), providerName: g.qf.냣낷())
        }
      };
      set
      {
        if (!(value?.GetItemByName(g.qf.냣냬()) is SettingItemLineOptions settingItemLineOptions))
          return;
        this.LineOption = (LineOptions) settingItemLineOptions.Value;
        // Visible is set after the options so that its setter computes the price when the line
        // turns on.
        this.Visible = this.LineOption.Enabled;
      }
    }

    public void Dispose()
    {
      this.model.NeedCentering -= new Action(this.RecalculateCenterPrice);
      this.LineOption = (LineOptions) null;
      Pen pen = this.linePen;
      if (pen == null)
        return;
      pen.Dispose();
    }
  }
}
