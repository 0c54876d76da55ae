/*
 * Draws a horizontal numeric axis under a chart window and lets the user zoom the X axis by
 * dragging or scrolling over it. FindMinMax reads the visible data range from the window's points
 * converter, GetStepPoints turns that range into evenly spaced tick values using the base class
 * step helpers, and Draw maps each tick to a screen X to paint labels, tick marks and optional
 * grid lines. The mouse handlers share mouseState and lastMouseLocation: a press in the label
 * strip starts Moving, each move turns the pixel delta into a ZoomX call on Window, and release
 * clears the state.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class ChartNumberHorizontalScaleRenderer :
  ChartNumberScaleRenderer
{
  /// <summary>
  /// Becomes Moving only in ProcessMouseDown; a release, or a press anywhere else, resets it to
  /// None.
  /// </summary>
  private ChartMouseState mouseState = ChartMouseState.None;
  /// <summary>
  /// Updated on every move, even when not dragging, so the first drag delta is measured from the
  /// last hover position.
  /// </summary>
  private Point lastMouseLocation = Point.Empty;
  /// <summary>
  /// When true, tick marks and grid lines are drawn only at ticks whose label was actually drawn.
  /// </summary>
  public bool drawScaleForVisibleLabelsOnly;
  /// <summary>
  /// Skips the horizontal bounds test for labels, but the overlap test against the previous label
  /// still applies.
  /// </summary>
  public bool forceDrawingOfLabels;
  /// <summary>
  /// Zoom target for the mouse handlers; while it is null, wheel and drag input goes to the base
  /// class.
  /// </summary>
  public ChartWindow Window;
  /// <summary>
  /// Copied from Rectangle on each Draw and used as both the clip and the drag hit area, so
  /// dragging cannot start before the first full draw.
  /// </summary>
  private Rectangle labelsRectangle;

  public override bool FindMinMax(
    out double min,
    out double max,
    ChartWindow window)
  {
    min = window.PointsConverter.GetDataX(window.Rectangle.Left);
    max = window.PointsConverter.GetDataX(window.Rectangle.Right - 50);
    return true;
  }

  protected virtual List<double> GetStepPoints(
    double minV,
    double maxV,
    int width = 20)
  {
    int maxV1 = this.Rectangle.X + this.Rectangle.Width;
    int minV1 = this.Rectangle.X;
    // The width argument is replaced by the wider of the formatted min and max labels.
    width = Math.Max(TextRenderer.MeasureText(this.FormatValue(minV), this.settings.PriceScaleFont).Width, TextRenderer.MeasureText(this.FormatValue(maxV), this.settings.PriceScaleFont).Width);
    // Targets one tick per 3.5 label widths. Example: 40 px labels give 140 px; if 1000 px show
    // 500 units, the raw step is 70, which lies between 50 and 100 and is nearer 50, so the step
    // is 50.
    double step = this.CalcStep(maxV, minV, maxV1, minV1, (int) (width * 3.5));
    double start = this.CalcStart(step, minV);
    List<double> stepPoints = new List<double>();
    // Summing in decimal keeps each tick an exact multiple of the step. The loop runs three steps
    // past max. A value outside the decimal range throws, and Draw's catch logs it.
    for (decimal num = (decimal) start; num <= (decimal) (maxV + 3.0 * step); num += (decimal) step)
      stepPoints.Add((double) num);
    return stepPoints;
  }

  public override void Draw(
    Graphics gr,
    ChartWindow window,
    ChartWindowsContainerBase windowsContainer,
    object advParams = null)
  {
    // An invisible scale paints nothing, not even its background.
    if (!this.Visible)
      return;
    Rectangle rectangle1 = this.Rectangle;
    Rectangle clientRectangle = window.ClientRectangle;
    // The background and axis line are painted before the data check, so an empty scale still
    // shows its frame.
    gr.FillRectangle((Brush) this.settings.scaleBackBrush, rectangle1);
    gr.DrawLine(this.settings.scaleAxisPen, clientRectangle.X - window.PaddingLeft, rectangle1.Y, clientRectangle.Right, rectangle1.Y);
    // A null Series does not stop drawing; only a non-null, empty one does.
    if (this.Series != null && this.Series.Count == 0 || !this.FindMinMax(out double min, out double max, window))
      return;
    this.labelsRectangle = this.Rectangle;
    // Everything up to ResetClip, grid lines included, is clipped to the scale area.
    gr.SetClip(this.labelsRectangle);
    try
    {
      int num = 0;
      // Holds the right edge of the last drawn label plus one label width. Example: a 40 px label
      // at tick 100 spans 80..120 and sets this to 140, so the next label's left edge must lie
      // past 140.
      double val1_1 = 0.0;
      List<double> stepPoints = this.GetStepPoints(min, max, 20);
      string str1 = string.Empty;
      foreach (double num2 in stepPoints)
      {
        ++num;
        double pointX = this.GetPointX(window, min, max, num2);
        if (pointX > (double) rectangle1.Left && pointX < (double) rectangle1.Right)
        {
          bool flag = false;
          string str2 = this.FormatValue(num2, AxisTypes.AxisX);
          // Ticks whose text matches the previous label are skipped entirely, tick mark included;
          // this happens when the format is coarser than the step.
          if (!(str2 == str1))
          {
            str1 = str2;
            float val2 = gr.MeasureString(str2, this.settings.PriceScaleFont).Width;
            // Centres the label on its tick.
            double val2_1 = pointX - (double) val2 / 2.0;
            if (val1_1 < val2_1 && (val2_1 >= (double) (clientRectangle.Left - window.PaddingLeft) && val2_1 + (double) val2 <= (double) (clientRectangle.Right + val2) || this.forceDrawingOfLabels))
            {
              gr.DrawString(str2, this.settings.PriceScaleFont, (Brush) this.settings.scaleTextBrush, (float) val2_1, (float) (rectangle1.Y + 4));
              val1_1 = pointX + (double) val2;
              flag = true;
            }
            if (this.drawScaleForVisibleLabelsOnly & flag || !this.drawScaleForVisibleLabelsOnly)
            {
              if (this.settings.ScaleGridVisibility)
                gr.DrawLine(this.settings.scaleGridPen, (float) pointX, (float) clientRectangle.Y, (float) pointX, (float) (clientRectangle.Y + clientRectangle.Height));
              gr.DrawLine(this.settings.scaleAxisPen, (float) pointX, (float) rectangle1.Y, (float) pointX, (float) (rectangle1.Y + 3));
            }
          }
        }
      }
    }
    catch (Exception ex)
    {
      // The exception is logged and not rethrown, so ResetClip still runs.
      Core.Instance.Loggers.Log(ex);
    }
    gr.ResetClip();
  }

  protected virtual double GetPointX(
    ChartWindow window,
    double minV,
    double maxV,
    double x)
  {
    // This version ignores the min and max and maps x through the window's converter alone.
    return window.PointsConverter.GetScreenX(x);
  }

  public ChartNumberHorizontalScaleRenderer(ChartNumberScaleRendererSettings settings)
    : base(settings)
  {
  }

  public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
  {
    // The hit area takes its horizontal extent from the last drawn labels and its vertical extent
    // from the current Rectangle. Only the one button value tested here starts a drag, and
    // returning true keeps the base class from seeing the press.
    if (new Rectangle(this.labelsRectangle.X, this.Rectangle.Y, this.labelsRectangle.Width, this.Rectangle.Height).Contains(e.Location) && (int) e.Button == 1048576)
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
      // Dragging left zooms by a positive fraction of the width. Example: 50 px left on a 500 px
      // scale gives ZoomX(0.1).
      this.Window.ZoomX((double) -(e.Location.X - this.lastMouseLocation.X) / (double) this.Rectangle.Width);
      e.NeedRedraw = true;
    }
    this.lastMouseLocation = e.Location;
    return base.ProcessMouseMove(e);
  }

  public override bool ProcessMouseWheel(NativeMouseEventArgs e)
  {
    if (this.Window != null && this.Rectangle.Contains(e.Location))
    {
      // The wheel delta is negated and scaled by width. Example: a delta of 120 on a 600 px scale
      // gives ZoomX(-0.2).
      this.Window.ZoomX(-(double) e.Delta / (double) this.Rectangle.Width);
      return true;
    }
    return base.ProcessMouseWheel(e);
  }
}
