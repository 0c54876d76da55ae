/*
 * Drives the interactive creation of a chart drawing. A tool comes from the factory for the
 * current DrawingType and receives clicks through AddPoint and mouse moves through
 * ProcessPosition. Both map the screen location into data coordinates for each point not yet
 * placed, so unplaced points follow the cursor as a preview. Reset must run first, because most
 * members use the current tool without a null check. When the click count reaches the tool's
 * maximum, or the caller forces it, the tool goes to the chart's command processor and state is
 * cleared; Cancel finishes with fewer points if the minimum is met and otherwise discards the
 * tool.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
  [SuppressMessage("ReSharper", "SuspiciousTypeConversion.Global")]
  internal class DrawingToolStrategy : INewToolStrategy, IDisposable, ISnapToCandle
  {
    private Func<DrawingType, DataCacheTool> _toolFactory;
    /// <summary>
    /// Screen locations of the clicks placed so far; its Count is the index of the next point to
    /// place and is compared with the tool's point limits.
    /// </summary>
    private readonly List<Point> _points;
    /// <summary>
    /// Maps a raw cursor position before it becomes a data point; ApplyNewSnapMode replaces it, and
    /// the constructor installs the variant for useSnap false.
    /// </summary>
    private IScreenPointsConverter _pointsConverter;
    private Chart _chart;
    private bool _pendingFinish;
    private DataCacheTool _currentTool;
    private ChartWindow _toolWindow;
    private DrawingType _drawingType;

    public event Action OnCancelToolCreation;

    public DrawingToolStrategy(Func<DrawingType, DataCacheTool> toolFactory, Chart chart)
    {
      this._toolFactory = toolFactory;
      this.ApplyNewSnapMode(false);
      this._points = new List<Point>(3);
      this._chart = chart;
    }

    /// <summary>
    /// True once every point the tool can hold has been clicked; requires a current tool set by
    /// Reset.
    /// </summary>
    public bool Finished => this._points.Count == this._currentTool.MaxPointsCount;

    public DataCacheTool CurrentTool => this._currentTool;

    public ChartWindow ToolWindow => this._toolWindow;

    /// <summary>
    /// Disposes the tool only when asked, because Complete has already handed it to the add
    /// command. The cancel event is raised on every reset, including after a successful completion.
    /// </summary>
    private void ResetState(bool disposeTool)
    {
      this._points.Clear();
      this._toolWindow = null;
      if (disposeTool)
        ((IDisposable) this._currentTool)?.Dispose();
      this._currentTool = null;
      this.OnCancelToolCreation?.Invoke();
    }

    private bool TryComplete()
    {
      if (this.IsToolBusy())
        return false;
      this.Complete();
      return true;
    }

    /// <summary>
    /// Stamps the tool with the number of the window it was drawn in and promotes it to global
    /// availability when the tool demands that. It then adds the tool to its chart collection
    /// through a command and clears state without disposing it.
    /// </summary>
    private void Complete()
    {
      if (this._currentTool == null)
        return;

      if (this._toolWindow != null)
        this._currentTool.WinNum = this._toolWindow.WindowNumber;

      if (this._currentTool.ForceGlobalAvailability)
        this._currentTool.Availability = DrawingAvailability.Global;

      this._chart.CommandProcessor.ExecuteCommand(new AddDrawingChartCommand(this._currentTool.GetRelatedCollection(this._chart), this._currentTool));
      this.ResetState(false);
    }

    private bool IsToolBusy()
    {
      var renderer = this.GetNewToolRenderer(this._toolWindow);
      if (renderer == null)
        return false;

      _ = renderer.ToolView;
      return false;
    }

    private ChartNewToolRenderer GetNewToolRenderer(ChartWindow window)
    {
      return window?.GetRenderer<ChartNewToolRenderer>();
    }

    /// <summary>
    /// startIndex is the index of the point being placed; every point from there up to PointLevel
    /// is moved to the location, so the current point and any preview points track the cursor.
    /// </summary>
    private void UpdatePoints(ChartWindow window, Point location, int startIndex)
    {
      this.EnsurePointLevel(startIndex);

      // Drawings of this kind also get their preview renderer's screen points written directly, so
      // the preview shows the raw location.
      if (this._currentTool is IFixLocationDrawing)
      {
        var toolView = this.GetNewToolRenderer(window)?.ToolView;
        if (toolView != null)
        {
          for (var i = startIndex; i < this._currentTool.PointLevel; i++)
          {
            toolView.screenPoints[i][0] = location.X;
            toolView.screenPoints[i][1] = location.Y;
          }
        }
      }

      // Only the main window uses the series' relative or log scale; other windows treat Y as
      // regular values.
      var dataType = window == this._chart.MainWindow
        ? this._chart.cashItemSeriesSettings.DataType
        : ChartCashItemSeriesDataType.Regular;

      for (var i = startIndex; i < this._currentTool.PointLevel; i++)
      {
        var point = this._currentTool.Points[i];
        double x = location.X;
        double y = location.Y;

        // With Shift held, a rotation-step drawing snaps each point after the first to a 45-degree
        // direction from the first point. The first point's Y is stored unscaled, so it goes
        // through the scale's Calculate before conversion to screen.
        if (this._currentTool is IRotationStepDrawing && startIndex > 0 &&
            this._chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
        {
          double originX = window.PointsConverter.GetScreenX(this._currentTool.Points[0][0], null);
          double originY = window.PointsConverter.GetScreenY(this._currentTool.Points[0][1]);

          switch (dataType)
          {
            case ChartCashItemSeriesDataType.Relative:
              originY = window.PointsConverter.GetScreenY(this._chart.cashItemSeriesSettings.relativeDataConverter.Calculate(this._currentTool.Points[0][1]));
              break;
            case ChartCashItemSeriesDataType.Log:
              originY = window.PointsConverter.GetScreenY(this._chart.cashItemSeriesSettings.logDataConverter.Calculate(this._currentTool.Points[0][1]));
              break;
          }

          SnapToRotationStep(originX, originY, ref x, ref y);
        }
        else
        {
          this._pointsConverter.Convert(window, ref x, ref y);
        }

        // Screen Y is read back in the displayed scale, and Revert maps it to the stored value,
        // the inverse of the Calculate used above.
        var dataY = window.PointsConverter.GetDataY(y);
        switch (dataType)
        {
          case ChartCashItemSeriesDataType.Relative:
            dataY = this._chart.cashItemSeriesSettings.relativeDataConverter.Revert(dataY);
            break;
          case ChartCashItemSeriesDataType.Log:
            dataY = this._chart.cashItemSeriesSettings.logDataConverter.Revert(dataY);
            break;
        }

        point[0] = window.PointsConverter.GetDataX(x);
        point[1] = dataY;
      }
    }

    /// <summary>
    /// Adds one point slot when the index to fill is just past the existing slots and the tool can
    /// still grow; otherwise existing slots are reused.
    /// </summary>
    private void EnsurePointLevel(int index)
    {
      if (index == this._currentTool.PointLevel && index < this._currentTool.MaxPointsCount)
        this._currentTool.AddMorePoints(1);
    }

    /// <summary>
    /// Finds the cursor's angle from the origin in the range 0 to 2π and rounds it to the nearest
    /// multiple of π/4 by adding π/8 and truncating, keeping the original distance. Example: dx 10,
    /// dy 3 gives about 0.29 rad; (0.29 + 0.39) / 0.785 truncates to 0, so the point lands about
    /// 10.44 to the right of the origin. A point at the origin gets angle 0 and length 0 and stays
    /// put.
    /// </summary>
    private static void SnapToRotationStep(double originX, double originY, ref double x, ref double y)
    {
      var dx = x - originX;
      var dy = y - originY;
      var angle = 0d;

      if (dx > 0d && dy >= 0d)
        angle = Math.Atan(dy / dx);
      else if (dx > 0d && dy < 0d)
        angle = Math.Atan(dy / dx) + Math.PI * 2;
      else if (dx < 0d)
        angle = Math.Atan(dy / dx) + Math.PI;
      else if (dx == 0d && dy > 0d)
        angle = Math.PI / 2;
      else if (dx == 0d && dy < 0d)
        angle = Math.PI * 1.5;

      var step = Math.PI / 4;
      var halfStep = Math.PI / 8;
      angle = Math.Truncate((angle + halfStep) / step) * step;

      var length = Math.Sqrt(Math.Pow(dx, 2d) + Math.Pow(dy, 2d));
      dx = length * Math.Cos(angle);
      dy = length * Math.Sin(angle);

      x = dx + originX;
      y = dy + originY;
    }

    /// <summary>
    /// Clicks outside the window's client area are refused and return false.
    /// </summary>
    public bool AddPoint(ChartMouseNativeEventArgs e, bool stayInDrawingMode = true, bool forceFinished = false)
    {
      var window = e.Window as ChartWindow;
      if (window == null || !window.ClientRectangle.Contains(e.Location))
        return false;

      var location = e.Location;
      this.UpdatePoints(window, location, this._points.Count);

      this._currentTool.PointsInitialized++;
      this._toolWindow = window;
      this._points.Add(location);

      // Complete clears the current tool, so a follow-up tool can only be created after it.
      // Holding Ctrl keeps drawing even when the caller asked to leave drawing mode, and the chart
      // is flagged that Ctrl continued the action.
      if ((this.Finished || forceFinished) && this.TryComplete())
      {
        var ctrlPressed = this._chart.ModifierKeys.ModifierKeys == NativeModifierKeys.Control;
        if (stayInDrawingMode || ctrlPressed)
        {
          if (ctrlPressed)
            this._chart.ActionWasContinuedByPressedCTRL = true;
          this.CreateNextTool();
        }
        else
        {
          this._chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(this._chart, this._drawingType, null));
        }
      }

      return true;
    }

    private void CreateNextTool()
    {
      this._currentTool = this._toolFactory.Invoke(this._drawingType);
    }

    /// <summary>
    /// Moves the unplaced points to the cursor without committing anything; the location is not
    /// checked against the client area.
    /// </summary>
    public bool ProcessPosition(ChartMouseNativeEventArgs e)
    {
      var window = e.Window as ChartWindow;
      if (window == null)
        return false;

      var location = e.Location;
      this.UpdatePoints(window, location, this._points.Count);
      return true;
    }

    public bool Cancel()
    {
      if (this._pendingFinish)
      {
        this._pendingFinish = false;
        this.Complete();
        return true;
      }

      if (this._currentTool == null)
        return false;

      // With enough clicks, the preview slots beyond them are dropped and the tool is kept: with
      // minimum 2, two clicks and PointLevel 3, one slot is removed. With too few clicks, the
      // partial tool is disposed.
      if (this._points.Count >= this._currentTool.MinPointsCount)
      {
        this._currentTool.RemoveLastPoints(this._currentTool.PointLevel - this._points.Count);
        this.TryComplete();
      }
      else
      {
        this.ResetState(true);
      }

      return true;
    }

    /// <summary>
    /// The type is remembered so that follow-up tools created after completion are of the same
    /// type.
    /// </summary>
    public void Reset(DrawingType type)
    {
      this._drawingType = type;
      this._currentTool = this._toolFactory.Invoke(type);
    }

    /// <summary>
    /// Disposes any unfinished tool and raises the cancel event; afterwards the strategy cannot be
    /// used, because the chart and factory are released.
    /// </summary>
    public void Dispose()
    {
      this._chart = null;
      this.ResetState(true);
      this._toolFactory = null;
    }

    public void ApplyNewSnapMode(bool useSnap)
    {
      this._pointsConverter = ScreenPointsConverterFactory.GetScreenPointsConverter(useSnap);
    }
  }
}
