/*
 * Draws a vertical numeric scale beside a chart window and lets the user zoom Y by dragging or
 * scrolling over it. GetScaleValues reads the data values at the top and bottom of the window's
 * client area, asks the base class for a step of about 25 pixels, and builds the tick list. Draw
 * uses that list to paint labels and lines, and GetPreferredWidth uses it to size the scale to its
 * widest label. DrawLines is the overridable hook for lines. The mouse handlers share mouseState
 * and lastMouseLocation to turn drags into ZoomY calls on Window.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;

#nullable disable
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  public class ChartNumberVerticalScaleRenderer : ChartNumberScaleRenderer
  {
    private ChartMouseState mouseState = ChartMouseState.None;
    private Point lastMouseLocation = Point.Empty;
    public ChartWindow Window;

    public ChartNumberVerticalScaleRenderer(ChartNumberScaleRendererSettings settings)
      : base(settings)
    {
    }

    private double[] GetScaleValues(ChartWindow window)
    {
      Rectangle rectangle = this.Rectangle;
      // dataY1 is the value at the client top and dataY2 the value at its bottom; ticks are built
      // upward from dataY2.
      double dataY1 = window.PointsConverter.GetDataY(window.ClientRectangle.Y);
      double dataY2 = window.PointsConverter.GetDataY(window.ClientRectangle.Bottom);
      // An unusable range returns no values. Draw then paints only the background and axis, and
      // GetPreferredWidth keeps Size.Width.
      if (double.IsNegativeInfinity(dataY1) || double.IsPositiveInfinity(dataY2) || double.IsNaN(dataY1) || double.IsNaN(dataY2) || dataY2 == double.MaxValue || dataY1 == double.MinValue)
        return new double[0];
      int num1 = rectangle.Y + rectangle.Height;
      int y = rectangle.Y;
      // Example: a top value of 110, a bottom value of 100 and a height of 250 px give a raw step
      // of 25 × 10 / 250 = 1.
      double step = this.CalcStep(dataY1, dataY2, (double) num1, (double) y, 25);
      double start = this.CalcStart(step, dataY2);
      // A zero step returns no values instead of being used as the divisor below.
      if (step == 0.0)
        return new double[0];
      // Counts ticks from start to three steps past the top value. Example: (110 + 3 − 100) / 1 =
      // 13, giving 100 through 112.
      int length = (int) ((dataY1 + 3.0 * step - start) / step);
      double[] doubleArray = new double[length];
      for (int index1 = 0; index1 < length; ++index1)
      {
        int index2 = index1;
        Decimal num2 = (Decimal) start;
        Decimal num3 = (Decimal) index1;
        Decimal num4 = (Decimal) step;
        // Each value is computed in decimal from its index rather than by summing, so rounding
        // error does not build up along the scale.
        double num5 = (double) (num2 + num3 * num4);
        doubleArray[index2] = num5;
      }
      return doubleArray;
    }

    public override void Draw(
      Graphics gr,
      ChartWindow window,
      ChartWindowsContainerBase windowsContainer,
      object advParams = null)
    {
      if (!this.Visible)
        return;
      Rectangle rectangle = this.Rectangle;
      Rectangle clientRectangle = window.Rectangle;
      gr.FillRectangle((Brush) this.settings.scaleBackBrush, rectangle);
      // The axis line sits on the side facing the chart: the right edge when docked left, the left
      // edge otherwise.
      if (this.Docking == DockStyle.Left)
        gr.DrawLine(this.settings.scaleAxisPen, rectangle.X + rectangle.Width - 1, rectangle.Y, rectangle.X + rectangle.Width - 1, rectangle.Y + clientRectangle.Y + clientRectangle.Height);
      else
        gr.DrawLine(this.settings.scaleAxisPen, rectangle.X, rectangle.Y, rectangle.X, rectangle.Y + clientRectangle.Y + clientRectangle.Height);
      // Truncated to whole pixels for vertical centring.
      int num = (int) this.settings.PriceScaleFont.Size;
      foreach (double num1 in this.GetScaleValues(window))
      {
        float num2 = (float) window.PointsConverter.GetScreenY(num1);
        if ((double) num2 > (double) rectangle.Y && (double) num2 < (double) (rectangle.Y + rectangle.Height))
          this.DrawLines(gr, rectangle, clientRectangle, num2);
        if ((double) num2 > (double) rectangle.Top && (double) num2 < (double) rectangle.Bottom)
        {
          string s = this.FormatValue(num1);
          int width = (int) gr.MeasureString(s, this.settings.PriceScaleFont).Width;
          // Centres the label on its tick. Example: a 10 px font and a tick at 200 put the label
          // top at 200 − 5 − 1 = 194.
          float num3 = num2 - (float) (num / 2) - 1f;
          if ((double) num3 >= (double) rectangle.Top && (double) num3 <= (double) rectangle.Bottom)
            gr.DrawString(s, this.settings.PriceScaleFont, (Brush) this.settings.scaleTextBrush, (float) (rectangle.X + rectangle.Width - 4 - width), num3);
        }
      }
    }

    protected virtual void DrawLines(
      Graphics gr,
      Rectangle scaleRect,
      Rectangle windowClientRect,
      float ty)
    {
      // Docked left, the grid runs from the scale's right edge to 25 px past the window's right
      // edge, and the tick mark reaches 3 px back into the scale. Otherwise the grid runs from the
      // window's left edge to the scale, and the tick reaches 3 px into it.
      if (this.Docking == DockStyle.Left)
      {
        gr.DrawLine(this.settings.scaleGridPen, (float) (scaleRect.X + scaleRect.Width), ty, (float) (windowClientRect.X + windowClientRect.Width + 25), ty);
        gr.DrawLine(this.settings.scaleAxisPen, (float) (scaleRect.X + scaleRect.Width - 3), ty, (float) (scaleRect.X + scaleRect.Width), ty);
      }
      else
      {
        gr.DrawLine(this.settings.scaleGridPen, (float) windowClientRect.X, ty, (float) scaleRect.X, ty);
        gr.DrawLine(this.settings.scaleAxisPen, (float) scaleRect.X, ty, (float) (scaleRect.X + 3), ty);
      }
    }

    /// <summary>
    /// Returns the widest label plus 5 px, truncated to an int. With no values it falls back to the
    /// current Size.Width.
    /// </summary>
    public int GetPreferredWidth(Graphics gr, ChartWindow window)
    {
      float num1 = 0.0f;
      double[] array = this.GetScaleValues(window);
      if (array.Length == 0)
        return this.Size.Width;
      foreach (double num2 in array)
      {
        string s = this.FormatValue(num2);
        num1 = Math.Max(num1, 5f + gr.MeasureString(s, this.settings.PriceScaleFont).Width);
      }
      return (int) num1;
    }

    public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
    {
      // Only the one button value tested here starts a drag; returning true keeps the base class
      // from seeing the press.
      if (this.Rectangle.Contains(e.Location) && (int) e.Button == 1048576)
      {
        this.mouseState = ChartMouseState.Moving;
        return true;
      }
      this.mouseState = ChartMouseState.None;
      return base.ProcessMouseDown(e);
    }

    public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
    {
      this.mouseState = ChartMouseState.None;
      return base.ProcessMouseUp(e);
    }

    public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
    {
      if (this.Window != null && this.mouseState == ChartMouseState.Moving && this.Rectangle.Contains(e.Location))
      {
        // Dragging down zooms by a positive fraction of the height. Example: 30 px down on a 300
        // px scale gives ZoomY(0.1).
        this.Window.ZoomY((double) (e.Location.Y - this.lastMouseLocation.Y) / (double) this.Rectangle.Height);
        e.NeedRedraw = true;
      }
      this.lastMouseLocation = e.Location;
      return base.ProcessMouseMove(e);
    }

    public override bool ProcessMouseWheel(NativeMouseEventArgs e)
    {
      if (this.Window != null && this.Rectangle.Contains(e.Location))
      {
        // The wheel delta is halved and negated. Example: a delta of 120 on a 400 px scale gives
        // ZoomY(−0.15).
        this.Window.ZoomY(-((double) e.Delta / 2.0) / (double) this.Rectangle.Height);
        return true;
      }
      return base.ProcessMouseWheel(e);
    }
  }
}
