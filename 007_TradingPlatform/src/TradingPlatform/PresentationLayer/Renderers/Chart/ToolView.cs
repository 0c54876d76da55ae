/*
 * Renders one chart drawing tool and handles its hit testing and mouse editing. Each view wraps a
 * DataCacheTool that holds points in data space. UpdateScreenPoints converts them to pixel pairs
 * in screenPoints through the window's PointsConverter, with the series' relative or log transform
 * applied in the main window, and Draw paints lines, anchors and the selection from those pixels.
 * A mouse edit runs CheckSelection for hover, ProcessActivate to grab an anchor or the whole tool,
 * ProcessMoveStart, repeated ProcessNewPosition calls that write data coordinates back, then
 * ProcessMoveFinish and ProcessDeactivate. CreateToolView picks the subclass from the tool's
 * DrawingType, and the static ray helpers stretch a segment to the window edges for both drawing
 * and hit testing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public abstract partial class ToolView : ILocalizable, IDisposable, IThemeChanged
{
  /// <summary>
  /// One {x, y} pixel pair per tool point, allocated by InitPoints. UpdateScreenPointsALL replaces
  /// the whole array instead of editing it in place, so a reference taken earlier keeps the old
  /// pixels.
  /// </summary>
  public int[][] screenPoints;
  /// <summary>
  /// Hit areas of text billets, tested by BilletIsSelectCheck. Setting BilletsCount reallocates
  /// this array, so subclasses must refill it after each resize.
  /// </summary>
  protected Rectangle[] billetRects;
  /// <summary>
  /// When OnlyY, MoveScreenPoints keeps each point's data X and changes only Y. The constructor
  /// starts it at All.
  /// </summary>
  protected MovingType movingType;
  public DataCacheTool dataCacheTool;
  /// <summary>
  /// Chart this view is drawn on. It is -1 until CreateToolView assigns it, and it keys per-chart
  /// visibility and the move and selection callbacks.
  /// </summary>
  public long ChartID;
  /// <summary>
  /// Half-width in pixels of an anchor's hit box. FindSelectedPoint uses the same value 9 as a
  /// literal.
  /// </summary>
  protected const int POINT_DX = 9;
  /// <summary>
  /// Hover/selected state, built by the overridable CreateSetection while the constructor runs.
  /// </summary>
  internal readonly Selection selection;

  internal Selection Selection => this.selection;
  /// <summary>
  /// Drag state shared by the Process* methods: active anchor index, whole-tool flag, press
  /// position, cached screen points and last mouse location.
  /// </summary>
  internal readonly Movement movement;

  /// <summary>
  /// Setting discards every existing rectangle. For example, setting 3 yields three Rectangle.Empty
  /// entries that hit nothing until they are filled.
  /// </summary>
  protected int BilletsCount
  {
    get => this.billetRects.Length;
    set => this.billetRects = new Rectangle[value];
  }

  /// <summary>
  /// False once Dispose has cleared dataCacheTool, as well as when the tool is not in the Locked
  /// state.
  /// </summary>
  public bool Locked
  {
    get
    {
      return this.dataCacheTool != null && this.dataCacheTool.State == DrawingState.Locked;
    }
  }

  /// <summary>
  /// Visibility is stored per chart, keyed by ChartID. After Dispose the getter returns false and
  /// the setter does nothing.
  /// </summary>
  public virtual bool Visible
  {
    get
    {
      return this.dataCacheTool != null && this.dataCacheTool.VisibilityConfig.IsAllowed(this.ChartID);
    }
    set
    {
      if (this.dataCacheTool == null)
        return;
      this.dataCacheTool.VisibilityConfig.SetVisibilityOnChart(this.ChartID, value);
    }
  }

  /// <summary>
  /// dataCacheTool is assigned first because CreateSetection, CreateMovement, InitPoints and
  /// Localize all read it. The two factory methods are virtual, so a subclass override runs before
  /// that subclass's own constructor body. The pixel array holds user points plus derived ones; for
  /// example, PointLevel 2 with 1 additional point gives 3 pairs. BilletsCount = 0 leaves an empty,
  /// non-null array, which BilletIsSelectCheck then treats as no hit.
  /// </summary>
  protected ToolView(DataCacheTool dataCacheTool)
  {
    this.dataCacheTool = dataCacheTool;
    this.selection = this.CreateSetection();
    this.movement = this.CreateMovement();
    this.InitPoints(dataCacheTool.PointLevel + dataCacheTool.AdditionalPointsCount);
    this.movingType = MovingType.All;
    this.ChartID = -1L;
    this.Localize();
    this.BilletsCount = 0;
  }

  protected virtual Selection CreateSetection() => new Selection(this);

  protected virtual Movement CreateMovement() => new Movement();

  /// <summary>
  /// Each pair starts at {0, 0} until the first conversion. level is the total number of points,
  /// user points plus derived ones.
  /// </summary>
  protected void InitPoints(int level)
  {
    this.screenPoints = new int[level][];
    for (int index = 0; index < this.screenPoints.Length; ++index)
      this.screenPoints[index] = new int[2];
  }

  /// <summary>
  /// The first pass converts only the user-placed points (PointLevel). If the tool asks for it, the
  /// flag is cleared before the rebuild so the rebuild happens once. The subclass then recomputes
  /// its derived points, with -1 meaning no single point moved, and a second pass converts every
  /// point including those just rebuilt.
  /// </summary>
  public virtual void UpdateScreenPoints(
    ChartWindow ww,
    ChartCashItemSeries cashItemSeries = null)
  {
    this.UpdateScreenPointsALL(ww, cashItemSeries, true);
    if (!this.dataCacheTool.ForceUpdateAdditionalPoints)
      return;
    this.dataCacheTool.ForceUpdateAdditionalPoints = false;
    this.UpdateAdditionalPoints(ww, -1, cashItemSeries);
    this.UpdateScreenPointsALL(ww, cashItemSeries);
  }

  /// <summary>
  /// The work is done on a copy, so any index past num keeps its previous pixels. Readers of
  /// screenPoints see either the old array or the finished one, because the reference is swapped
  /// only at the end. When onlyPointLevel is false, screenPoints must be at least as long as
  /// Points.
  /// </summary>
  public virtual void UpdateScreenPointsALL(
    ChartWindow ww,
    ChartCashItemSeries cashItemSeries = null,
    bool onlyPointLevel = false)
  {
    // The relative and log transforms apply only in the main window when the series and its
    // settings exist. Every other case is read as absolute.
    ChartCashItemSeriesDataType itemSeriesDataType = ww.IsMainWindow && cashItemSeries != null && cashItemSeries.settings != null ? cashItemSeries.settings.DataType : ChartCashItemSeriesDataType.Absolute;
    int num = onlyPointLevel ? this.dataCacheTool.PointLevel : this.dataCacheTool.Points.Length;
    int[][] screenPoints = this.CopyScreenPoints();
    for (int index = 0; index < num; ++index)
    {
      // Math.Round uses round-half-to-even by default, so a screen X of 10.5 becomes 10 and 11.5
      // becomes 12.
      screenPoints[index][0] = (int) Math.Round(ww.PointsConverter.GetScreenX(this.dataCacheTool.Points[index][0]));
      switch (itemSeriesDataType)
      {
        case ChartCashItemSeriesDataType.Absolute:
          screenPoints[index][1] = (int) Math.Round(ww.PointsConverter.GetScreenY(this.dataCacheTool.Points[index][1]));
          break;
        case ChartCashItemSeriesDataType.Relative:
          // The data value is first mapped through the series converter, and only the mapped value
          // goes to GetScreenY. MoveScreenPoints applies the matching Revert on the way back.
          screenPoints[index][1] = (int) Math.Round(ww.PointsConverter.GetScreenY(cashItemSeries.settings.relativeDataConverter.Calculate(this.dataCacheTool.Points[index][1])));
          break;
        case ChartCashItemSeriesDataType.Log:
          screenPoints[index][1] = (int) Math.Round(ww.PointsConverter.GetScreenY(cashItemSeries.settings.logDataConverter.Calculate(this.dataCacheTool.Points[index][1])));
          break;
      }
    }
    this.screenPoints = screenPoints;
  }

  public int[][] CopyScreenPoints()
  {
    int[][] numArray = new int[this.screenPoints.Length][];
    for (int index = 0; index < this.screenPoints.Length; ++index)
      numArray[index] = (int[]) this.screenPoints[index].Clone();
    return numArray;
  }

  /// <summary>
  /// Inverse of the conversion in UpdateScreenPointsALL: a screen position becomes data X and data
  /// Y, and the series converter's Revert undoes the relative or log transform. The data point
  /// array is edited in place. A pointNo outside Points is ignored without notification. Whole-tool
  /// drags pass false for both flags so that every point moves first and ProcessNewPosition fires
  /// one update at the end.
  /// </summary>
  protected virtual void MoveScreenPoints(
    ChartWindow ww,
    int pointNo,
    double newX,
    double newY,
    ChartCashItemSeries cashItemSeries = null,
    bool callFireUpdate = true,
    bool callUpdateAdditionalPoints = true)
  {
    if (pointNo < 0 || pointNo >= this.dataCacheTool.Points.Length)
      return;
    // Outside the main window, or without the series or its settings, the point is read as absolute.
    ChartCashItemSeriesDataType itemSeriesDataType = ww.IsMainWindow && cashItemSeries != null && cashItemSeries.settings != null ? cashItemSeries.settings.DataType : ChartCashItemSeriesDataType.Absolute;
    double[] point = this.dataCacheTool.Points[pointNo];
    if (this.movingType != MovingType.OnlyY)
      point[0] = ww.PointsConverter.GetDataX(newX);
    // This value is kept for Absolute. The Relative and Log cases recompute GetDataY and pass the
    // result through Revert.
    double num = ww.PointsConverter.GetDataY(newY);
    switch (itemSeriesDataType)
    {
      case ChartCashItemSeriesDataType.Relative:
        num = cashItemSeries.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(newY));
        break;
      case ChartCashItemSeriesDataType.Log:
        num = cashItemSeries.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(newY));
        break;
    }
    point[1] = num;
    if (callUpdateAdditionalPoints)
      this.UpdateAdditionalPoints(ww, pointNo, cashItemSeries);
    if (callFireUpdate)
      this.FireUpdate();
    // Runs on every call, even when both flags are false, so the tool hears about each point moved
    // during a whole-tool drag.
    this.dataCacheTool.OnMoveTool(this.ChartID);
  }

  internal virtual void UpdateAdditionalPoints(ChartWindow ww, int pointNo, ChartCashItemSeries cashItemSeries = null)
  {
  }

  /// <summary>
  /// Reads the field once and checks it, because Dispose sets it to null and drawing or mouse code
  /// can still call here afterwards.
  /// </summary>
  protected void FireUpdate()
  {
    DataCacheTool dataCacheTool = this.dataCacheTool;
    if (dataCacheTool == null)
      return;
    dataCacheTool.OnUpdateTool();
  }

  /// <summary>
  /// General lines are drawn before the checks, so they appear even when the anchors are skipped. A
  /// first point at or beyond ±999999999.9999999 pixels stops the rest. Hovered with ShowAllPoints
  /// set shows every anchor. Selected shows the selection outline and anchors. Any other state
  /// draws nothing more.
  /// </summary>
  public virtual void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
  {
    this.DrawGeneralLines(gr, ww);
    if (this.screenPoints == null || this.screenPoints.Length == 0 || (double) this.screenPoints[0][0] >= 999999999.9999999 || (double) this.screenPoints[0][1] >= 999999999.9999999 || (double) this.screenPoints[0][0] <= -999999999.9999999 || (double) this.screenPoints[0][1] <= -999999999.9999999)
      return;
    if (this.movement.ShowAllPoints && this.selection.CurrentState == SelectionState.Hovered)
    {
      this.DrawAllPoints(gr, ww);
    }
    else
    {
      if (this.selection.CurrentState != SelectionState.Selected)
        return;
      this.DrawSelection(gr, ww, param);
    }
  }

  /// <summary>
  /// With ShowAllPoints set, every initialized point is drawn, derived ones included. Otherwise
  /// only user points are drawn, the dragged anchor (ActivePointIndex) is left out, and the anchor
  /// under the mouse gets the highlight flag.
  /// </summary>
  protected virtual void DrawAllPoints(Graphics gr, ChartWindow ww)
  {
    if (this.movement.ShowAllPoints)
    {
      for (int index = 0; index < this.dataCacheTool.PointsInitialized; ++index)
        this.DrawPoint(gr, ww, this.screenPoints[index][0], this.screenPoints[index][1]);
    }
    else
    {
      for (int index = 0; index < this.dataCacheTool.PointLevel; ++index)
      {
        if (index != this.movement.ActivePointIndex)
        {
          if (index == this.selection.HoveredPointIndex)
            this.DrawPoint(gr, ww, this.screenPoints[index][0], this.screenPoints[index][1], true);
          else
            this.DrawPoint(gr, ww, this.screenPoints[index][0], this.screenPoints[index][1]);
        }
      }
    }
  }

  /// <summary>
  /// Draws a 10-pixel shadow disc under a 6-pixel ring, both centred on (x, y). Coordinates at the
  /// same ±999999999.9999999 bound as in Draw are skipped.
  /// </summary>
  protected virtual void DrawPoint(
    Graphics gr,
    ChartWindow ww,
    int x,
    int y,
    bool highlight = false)
  {
    if ((double) x >= 999999999.9999999 || (double) y >= 999999999.9999999 || (double) x <= -999999999.9999999 || (double) y <= -999999999.9999999)
      return;
    gr.FillEllipse((Brush) this.dataCacheTool.ShadowBrush, new Rectangle(x - 5, y - 5, 10, 10));
    gr.DrawEllipse(this.dataCacheTool.DotPen, new Rectangle(x - 3, y - 3, 6, 6));
  }

  protected virtual void DrawSelectedLine(Graphics gr, ChartWindow ww, int x1, int y1, int x2, int y2)
  {
    // The halo follows the tool's ray type, so a ray is highlighted out to the window edge instead
    // of only between the two points.
    ToolView.HighlightLineWithRay(gr, ww, (double) x1, (double) y1, (double) x2, (double) y2, this.dataCacheTool.RayType, this.dataCacheTool.PenHalo);
  }

  /// <summary>
  /// Draws a closed outline. With PointLevel 3 the segments are 0-1, 1-2 and 2-0. With PointLevel 2
  /// the same segment is drawn as 0-1 and again as 1-0.
  /// </summary>
  private void DrawSelectedLines(Graphics gr, ChartWindow ww)
  {
    for (int index = 0; index < this.dataCacheTool.PointLevel; ++index)
    {
      int index1 = index + 1 < this.dataCacheTool.PointLevel ? index + 1 : 0;
      this.DrawSelectedLine(gr, ww, this.screenPoints[index][0], this.screenPoints[index][1], this.screenPoints[index1][0], this.screenPoints[index1][1]);
    }
  }

  /// <summary>
  /// The halo is drawn only while nothing is grabbed or moving, so it does not lag behind a dragged
  /// point. The anchors are always drawn.
  /// </summary>
  protected virtual void DrawSelection(
    Graphics gr,
    ChartWindow ww,
    ChartRendererDrawingAdvancedParams param)
  {
    if (this.movement.ActivePointIndex == -1 && !this.movement.IsMoving)
      this.DrawSelectedLines(gr, ww);
    this.DrawAllPoints(gr, ww);
  }

  /// <summary>
  /// True when no anchor is grabbed and no drag is running, or when the last recorded mouse
  /// location lies on a billet.
  /// </summary>
  protected bool AllowSelection()
  {
    return this.movement.ActivePointIndex == -1 && !this.movement.IsMoving || this.BilletIsSelectCheck(this.movement.MouseLocation.X, this.movement.MouseLocation.Y);
  }

  /// <summary>
  /// A null tool gives null without logging. Several DrawingType values share one view class. NONE
  /// throws NotSupportedException. A type with no case leaves toolView null, so the ChartID
  /// assignment throws. Both of these, and any exception from a view constructor, are logged and
  /// end with null returned, so callers must check the result.
  /// </summary>
  public static ToolView CreateToolView(DataCacheTool dataCacheTool, long chartID, Chart chart = null)
  {
    if (dataCacheTool == null)
      return (ToolView) null;
    ToolView toolView = (ToolView) null;
    try
    {
      switch (dataCacheTool.Type)
      {
        // Both text types share one view class.
        // the tool's own Type (the view was made only under the tool factory's name, so the drawing had none)
        case DrawingType.TEXT:
        case DrawingType.TEXT_FIXED:
        case DrawingType.Text:
          toolView = (ToolView) new TextToolView(dataCacheTool);
          break;
        case DrawingType.TextDynamic:
          toolView = (ToolView) new TextToolView(dataCacheTool);
          break;
        case DrawingType.ArrowUp:
          toolView = (ToolView) new UpArrowToolView(dataCacheTool);
          break;
        case DrawingType.ArrowDown:
          toolView = (ToolView) new DownArrowToolView(dataCacheTool);
          break;
        case DrawingType.InfoLine:
          toolView = (ToolView) new InfoLineToolView(dataCacheTool);
          break;
        // the tool's own Type (the view was made only under the tool factory's name, so the drawing had none)
        case DrawingType.GannGridExtention:
        case DrawingType.GannGrid:
          toolView = (ToolView) new GannGridToolView(dataCacheTool);
          break;
        case DrawingType.GannFan:
          toolView = (ToolView) new GannFanToolView(dataCacheTool);
          break;
        case DrawingType.GannLine:
          toolView = (ToolView) new GannLineToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciTimeZone:
          toolView = (ToolView) new FibonacciTimeZoneToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciTimeExtension:
          toolView = (ToolView) new FibonacciTimeExtensionToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciTimeExpansion:
          toolView = (ToolView) new FibonacciTimeExpansionToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciPhiChannel:
          toolView = (ToolView) new FibonacciPhiChannelToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciFans:
          toolView = (ToolView) new FibonacciFansToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciEllipse:
          toolView = (ToolView) new FibonacciEllipseToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciSpiral:
          toolView = (ToolView) new FibonacciSpiralToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciArc:
          toolView = (ToolView) new FibonacciArcToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciPriceExpansion:
          toolView = (ToolView) new FibonacciPriceExpansionToolView(dataCacheTool);
          break;
        // the tool's own Type (the view was made only under the tool factory's name, so the drawing had none)
        case DrawingType.Fibonacci:
        case DrawingType.FibonacciRetracement:
          toolView = (ToolView) new FibonacciRetracementToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciPriceExtension:
          toolView = (ToolView) new FibonacciPriceExtensionToolView(dataCacheTool);
          break;
        // the tool's own type (the view was made only for FibonacciPriceExtensionIxvevio, which no tool has)
        case DrawingType.IxvevioFibonacciPriceExtension:
        case DrawingType.FibonacciPriceExtensionIxvevio:
          toolView = (ToolView) new IxvevioFibonacciPriceExtensionToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciTimePriceChannel:
          toolView = (ToolView) new ExtendedToolViews.FibonacciTimePriceChannelToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciTimeExtensionStatic:
          toolView = (ToolView) new FibonacciToolViews.FibonacciTimeExtensionStaticToolView(dataCacheTool);
          break;
        case DrawingType.PriceChannel:
          toolView = (ToolView) new PriceChannelToolView(dataCacheTool);
          break;
        case DrawingType.AndrewsPitchfork:
          toolView = (ToolView) new AndrewsPitchforkToolView(dataCacheTool);
          break;
        case DrawingType.Ellipse:
          toolView = (ToolView) new EllipseToolView(dataCacheTool);
          break;
        case DrawingType.Circle:
          toolView = (ToolView) new CircleToolView(dataCacheTool);
          break;
        case DrawingType.VerticalLine:
          toolView = (ToolView) new VerticalLineToolView(dataCacheTool);
          break;
        case DrawingType.HorizontalLine:
          toolView = (ToolView) new HorizontalLineToolView(dataCacheTool);
          break;
        case DrawingType.CrossLine:
          toolView = (ToolView) new CrossLineToolView(dataCacheTool);
          break;
        case DrawingType.POC:
          toolView = (ToolView) new POCLineToolView(dataCacheTool);
          break;
        // the VWAP drawing (its view had no case, so the drawing was never shown)
        case DrawingType.CustomVWAP:
          toolView = (ToolView) new DrawingTools.VwapToolView(dataCacheTool);
          break;
        case DrawingType.WeekPOC:
          toolView = (ToolView) new WeekPOCLineToolView(dataCacheTool);
          break;
        case DrawingType.VIPAnalysis:
          toolView = (ToolView) new VIPAnalysisLineToolView(dataCacheTool);
          break;
        // the tool's own Type (the view was made only under the tool factory's name, so the drawing had none)
        case DrawingType.AlertHorizontalLine:
        case DrawingType.AlertHorizontal:
          toolView = (ToolView) new AlertHorizontalLineToolView(dataCacheTool);
          break;
        // the tool's own Type (the view was made only under the tool factory's name, so the drawing had none)
        case DrawingType.AlertVerticalLine:
        case DrawingType.AlertVertical:
          toolView = (ToolView) new AlertVerticalLineToolView(dataCacheTool);
          break;
        case DrawingType.Line:
          toolView = (ToolView) new LineToolView(dataCacheTool);
          break;
        case DrawingType.LineArrow:
          toolView = (ToolView) new LineArrowToolView(dataCacheTool);
          break;
        case DrawingType.Rectangle:
          toolView = (ToolView) new RectangleToolView(dataCacheTool);
          break;
        case DrawingType.Triangle:
          toolView = (ToolView) new PolygonToolView(dataCacheTool);
          break;
        case DrawingType.Polygon:
          toolView = (ToolView) new PolygonToolView(dataCacheTool);
          break;
        case DrawingType.LineAngle:
          toolView = (ToolView) new LineAngleToolView(dataCacheTool);
          break;
        case DrawingType.Label:
          toolView = (ToolView) new LabelToolView(dataCacheTool);
          break;
        case DrawingType.RegressionChanel:
          toolView = (ToolView) new RegressionChanelToolView(dataCacheTool);
          break;
        case DrawingType.ABCPattern:
          toolView = (ToolView) new ABCPaternToolView(dataCacheTool);
          break;
        // the tool's own Type (the view was made only under the tool factory's name, so the drawing had none)
        case DrawingType.Butterfly:
        case DrawingType.ButterflyGartley:
          toolView = (ToolView) new ButterflyGartleyToolView(dataCacheTool);
          break;
        case DrawingType.HeadnShoulders:
          toolView = (ToolView) new HeadnShouldersToolView(dataCacheTool);
          break;
        case DrawingType.GannBox:
          toolView = (ToolView) new GannBoxToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciFlingHeights:
          toolView = (ToolView) new FibonacciToolViews.FibonacciFlingHeightsToolView(dataCacheTool);
          break;
        case DrawingType.PriceTargets:
          toolView = (ToolView) new PriceTargetsToolView(dataCacheTool);
          break;
        // the tool's own Type (the view was made only under the tool factory's name, so the drawing had none)
        case DrawingType.TPATool:
        case DrawingType.TPAStrategy:
          toolView = (ToolView) new TPAStrategyToolView(dataCacheTool);
          break;
        case DrawingType.WhaleSplash:
          toolView = (ToolView) new WhaleSplashToolView(dataCacheTool);
          break;
        case DrawingType.PriceMarker:
          toolView = (ToolView) new PriceMarkerToolView(dataCacheTool);
          break;
        case DrawingType.NoteMarker:
          toolView = (ToolView) new NoteMarkerToolView(dataCacheTool);
          break;
        case DrawingType.Comment:
          toolView = (ToolView) new CommentToolView(dataCacheTool);
          break;
        case DrawingType.FibonacciTimePriceChannelDynamic:
          toolView = (ToolView) new ExtendedToolViews.FibonacciTimePriceChannelDynamicToolView(dataCacheTool);
          break;
        case DrawingType.AngledLine:
          toolView = (ToolView) new AngledLineToolView(dataCacheTool);
          break;
        case DrawingType.GannAngles:
          toolView = (ToolView) new ExtendedToolViews.GannAnglesToolView(dataCacheTool);
          break;
        case DrawingType.GannCircle:
          toolView = (ToolView) new ExtendedToolViews.GannCircleToolView(dataCacheTool);
          break;
        case DrawingType.GannSquare:
          toolView = (ToolView) new ExtendedToolViews.GannSquareToolView(dataCacheTool);
          break;
        case DrawingType.RegressionPrice:
          toolView = (ToolView) new AnalysisToolViews.RegressionPriceToolView(dataCacheTool);
          break;
        case DrawingType.TradeList:
          toolView = (ToolView) new AnalysisToolViews.TradeListToolView(dataCacheTool);
          break;
        case DrawingType.PriceRange:
          toolView = (ToolView) new ExtendedToolViews.PriceRangeToolView(dataCacheTool);
          break;
        case DrawingType.Arc3P:
          toolView = (ToolView) new ArcToolView(dataCacheTool);
          break;
        // the fixed-range volume profile (it had no view; the tool's own Type is VolumeProfileSimple)
        case DrawingType.ProfileFixedRange:
        case DrawingType.VolumeProfileSimple:
          toolView = (ToolView) new VolumeProfileTools.CustomVolumeProfileToolView(dataCacheTool);
          break;
        // the retracement move up/down tools the tool factory makes (they had no view)
        case DrawingType.IxvevioFibonacciRetracementMoveUp:
          toolView = (ToolView) new IxvevioFibonacciMoveUp.IxvevioFibonacciRetracementMoveUpToolView(dataCacheTool);
          break;
        case DrawingType.IxvevioFibonacciRetracementMoveDown:
          toolView = (ToolView) new IxvevioFibonacciMoveDown.IxvevioFibonacciRetracementMoveDownToolView(dataCacheTool);
          break;
        case DrawingType.NONE:
          throw new NotSupportedException("NONE ToolView type is not supported");
      }
      // Assigned after construction, so a view's constructor always sees ChartID -1.
      toolView.ChartID = chartID;
    }
    catch (Exception ex)
    {
      Core.Instance.Loggers.Log(ex);
    }
    return toolView;
  }

  public virtual void TickAsync()
  {
  }

  /// <summary>
  /// Changes only the selection state. Drag fields are untouched, so no whole-tool move is armed.
  /// </summary>
  public void SelectTool() => this.selection.CurrentState = SelectionState.Selected;

  /// <summary>
  /// Arms a whole-tool drag from this mouse position. Clearing PrevScreenPoints makes the next
  /// ProcessNewPosition take a fresh snapshot of the points.
  /// </summary>
  public void SelectTool(Point mousePosition)
  {
    this.movement.PrevX = mousePosition.X;
    this.movement.PrevY = mousePosition.Y;
    this.movement.PrevScreenPoints = (double[][]) null;
    this.movement.MoveWholeTool = true;
    this.selection.CurrentState = SelectionState.Selected;
  }

  public void ResetSelection() => this.selection.CurrentState = SelectionState.None;

  /// <summary>
  /// Hover test for the mouse at (x, y). The location is stored first because DrawBilletWithText
  /// reads it to highlight billets. PreSelectAction may decide the result; a null from it falls
  /// through to the geometric IsSelectCheck. PostSelectAction then moves the hover state to match
  /// the result.
  /// </summary>
  internal virtual bool CheckSelection(int x, int y, Rectangle screenRect)
  {
    this.movement.MouseLocation = new Point(x, y);
    bool? nullable = this.PreSelectAction(x, y);
    if (!nullable.HasValue)
      nullable = new bool?(this.IsSelectCheck(x, y, screenRect));
    bool flag = nullable.Value;
    this.PostSelectAction(x, y, flag);
    return flag;
  }

  /// <summary>
  /// Refreshes the hovered anchor on every call. A selected tool or a running drag counts as hit
  /// without any geometry test, so a dragged tool is never dropped from hover when the mouse
  /// outruns it.
  /// </summary>
  protected virtual bool? PreSelectAction(int x, int y)
  {
    this.selection.HoveredPointIndex = this.FindSelectedPoint(x, y);
    if (this.selection.CurrentState == SelectionState.Selected)
      return new bool?(true);
    if (this.movement.IsMoving)
      return new bool?(true);
    return this.selection.HoveredPointIndex < 0 ? new bool?() : new bool?(true);
  }

  /// <summary>
  /// Tests the open polyline 0-1, 1-2 and so on, each segment stretched by the tool's ray type.
  /// Unlike DrawSelectedLines, it has no closing segment. A PointLevel of 0 or 1 always gives
  /// false.
  /// </summary>
  public virtual bool IsSelectCheck(int x, int y, Rectangle screenRect)
  {
    for (int index = 1; index < this.dataCacheTool.PointLevel; ++index)
    {
      if (this.IsSelectedLineWithRay(new Point(this.screenPoints[index - 1][0], this.screenPoints[index - 1][1]), new Point(this.screenPoints[index][0], this.screenPoints[index][1]), screenRect, x, y))
        return true;
    }
    return false;
  }

  /// <summary>
  /// Subclasses can give dragging a different hit area than hovering. By default both use the same
  /// test.
  /// </summary>
  public virtual bool IsSelectCheckForMove(int x, int y, Rectangle screenRect)
  {
    return this.IsSelectCheck(x, y, screenRect);
  }

  protected bool IsSelectedLineWithRay(
    Point startPoint,
    Point endPoint,
    Rectangle screenRect,
    int x,
    int y)
  {
    return this.IsSelectedLineWithRay(startPoint, endPoint, this.dataCacheTool.RayType, screenRect, x, y);
  }

  /// <summary>
  /// The segment is first stretched to the window edges according to rayType, so a ray can be
  /// grabbed anywhere along its extension. The value returned by CalcDistanceSqrFromPointToSection
  /// is compared directly with HitTestSize, and a value equal to the limit counts as a hit.
  /// </summary>
  protected bool IsSelectedLineWithRay(
    Point startPoint,
    Point endPoint,
    DrawingRayType rayType,
    Rectangle screenRect,
    int x,
    int y)
  {
    Point outStartPoint;
    Point outEndPoint;
    ToolView.GetLineWithRayCoords(screenRect, startPoint, endPoint, rayType, out outStartPoint, out outEndPoint);
    return ChartMath.CalcDistanceSqrFromPointToSection(new int[2]
    {
      outStartPoint.X,
      outStartPoint.Y
    }, new int[2]{ outEndPoint.X, outEndPoint.Y }, x, y) <= (double) this.dataCacheTool.HitTestSize;
  }

  /// <summary>
  /// None becomes Hovered on a hit, and Hovered becomes None on a miss, each followed by a redraw.
  /// Selected is left alone. ShowAllPoints is cleared on every call, so a setting made elsewhere
  /// lasts only until the next hover test.
  /// </summary>
  protected virtual void PostSelectAction(int x, int y, bool isSelect)
  {
    switch (this.selection.CurrentState)
    {
      case SelectionState.None:
        if (!isSelect)
          break;
        this.selection.CurrentState = SelectionState.Hovered;
        this.FireUpdate();
        break;
      case SelectionState.Hovered:
        if (isSelect)
          break;
        this.selection.CurrentState = SelectionState.None;
        this.FireUpdate();
        break;
    }
    this.movement.ShowAllPoints = false;
  }

  /// <summary>
  /// Works only for a selected tool. It returns the first user point whose x and y both differ from
  /// the mouse by less than 9, a 17×17 box. For an anchor at (100, 50), the mouse at (108, 42) hits
  /// and (109, 50) misses. When boxes overlap, the lower index wins.
  /// </summary>
  protected virtual int FindSelectedPoint(int x, int y)
  {
    if (this.selection.CurrentState != SelectionState.Selected)
      return -1;
    for (int index = 0; index < this.dataCacheTool.PointLevel; ++index)
    {
      int[] screenPoint = this.screenPoints[index];
      if (screenPoint[0] - x < 9 && screenPoint[0] - x > -9 && screenPoint[1] - y < 9 && screenPoint[1] - y > -9)
        return index;
    }
    return -1;
  }

  internal virtual void OnSelectionStateChanged(SelectionState state)
  {
    // Converts between the two enums by numeric value, so their members must stay in the same
    // order.
    this.dataCacheTool.OnSelectionStateChanged(this.ChartID, (DrawingSelectionState) state);
  }

  /// <summary>
  /// True while an anchor is grabbed or a whole-tool drag is armed, as set by ProcessActivate or
  /// SelectTool(Point) and cleared by ProcessDeactivate.
  /// </summary>
  public bool IsActivated => this.movement.ActivePointIndex != -1 || this.movement.MoveWholeTool;

  protected virtual int MinDistanceForStartMoving => 1;

  /// <summary>
  /// Uses the Manhattan distance from the press position. With the default of 1, a press at (10,
  /// 10) starts moving at (11, 10) but not at (10, 10).
  /// </summary>
  public virtual bool CheckMinDistanceForStartMoving(int x, int y)
  {
    return Math.Abs(this.movement.PrevX - x) + Math.Abs(this.movement.PrevY - y) >= this.MinDistanceForStartMoving;
  }

  /// <summary>
  /// Priority order: an anchor of a selected tool first, then the tool body, which arms a
  /// whole-tool drag, then a billet. A billet hit selects the tool and records the press position
  /// but does not set MoveWholeTool, so later ProcessNewPosition calls move nothing.
  /// </summary>
  public virtual bool ProcessActivate(int x, int y, Rectangle screenRect)
  {
    int num = this.FindSelectedPoint(x, y);
    if (num > -1)
    {
      this.movement.ActivePointIndex = num;
      return true;
    }
    if (this.IsSelectCheckForMove(x, y, screenRect))
    {
      this.movement.PrevX = x;
      this.movement.PrevY = y;
      this.movement.PrevScreenPoints = (double[][]) null;
      this.movement.MoveWholeTool = true;
      return true;
    }
    if (!this.BilletIsSelectCheck(x, y))
      return false;
    this.movement.PrevX = x;
    this.movement.PrevY = y;
    this.movement.PrevScreenPoints = (double[][]) null;
    this.selection.CurrentState = SelectionState.Selected;
    return true;
  }

  /// <summary>
  /// True if any billet rectangle contains the point. Rectangle.Contains excludes the right and
  /// bottom edges.
  /// </summary>
  public virtual bool BilletIsSelectCheck(int x, int y)
  {
    if (this.billetRects == null)
      return false;
    foreach (Rectangle r in this.billetRects)
    {
      if (r.Contains(x, y))
        return true;
    }
    return false;
  }

  /// <summary>
  /// Drawing reads IsMoving to stop drawing the selection halo while a drag is under way.
  /// </summary>
  public virtual void ProcessMoveStart() => this.movement.IsMoving = true;

  /// <summary>
  /// A grabbed anchor jumps straight to the mouse position. A whole-tool drag first snapshots every
  /// point's unrounded screen position. Each call then offsets that snapshot by the total distance
  /// from the press point, so rounding does not build up. For example, with the press at (100,
  /// 200), a point at (150, 180) and the mouse at (110, 195), the point goes to (160, 175). Derived
  /// points are moved with the rest instead of being recomputed.
  /// </summary>
  public virtual void ProcessNewPosition(
    ChartWindow window,
    double x,
    double y,
    ChartCashItemSeries cashItemSeries = null)
  {
    if (window == null || this.dataCacheTool == null)
      return;
    int num = this.movement.ActivePointIndex;
    if (num > -1)
    {
      this.MoveScreenPoints(window, num, x, y, cashItemSeries);
    }
    else if (this.movement.MoveWholeTool)
    {
      if (this.movement.PrevScreenPoints == null)
      {
        ChartCashItemSeriesDataType itemSeriesDataType = window.IsMainWindow && cashItemSeries != null && cashItemSeries.settings != null ? cashItemSeries.settings.DataType : ChartCashItemSeriesDataType.Absolute;
        // The copy gives an array of the right shape; every value is overwritten with screen
        // coordinates below.
        double[][] points = this.dataCacheTool.CopyPoints();
        for (int index = 0; index < points.Length; ++index)
        {
          points[index][0] = window.PointsConverter.GetScreenX(this.dataCacheTool.Points[index][0]);
          switch (itemSeriesDataType)
          {
            case ChartCashItemSeriesDataType.Absolute:
              points[index][1] = window.PointsConverter.GetScreenY(this.dataCacheTool.Points[index][1]);
              break;
            case ChartCashItemSeriesDataType.Relative:
              points[index][1] = window.PointsConverter.GetScreenY(cashItemSeries.settings.relativeDataConverter.Calculate(this.dataCacheTool.Points[index][1]));
              break;
            case ChartCashItemSeriesDataType.Log:
              points[index][1] = window.PointsConverter.GetScreenY(cashItemSeries.settings.logDataConverter.Calculate(this.dataCacheTool.Points[index][1]));
              break;
          }
        }
        this.movement.PrevScreenPoints = points;
        this.movement.MoveWholeTool = true;
      }
      double num1 = x - this.movement.PrevX;
      double num2 = y - this.movement.PrevY;
      double[][] prevScreenPoints = this.movement.PrevScreenPoints;
      for (int pointNo = 0; pointNo < prevScreenPoints.Length; ++pointNo)
      {
        double[] numArray = prevScreenPoints[pointNo];
        this.MoveScreenPoints(window, pointNo, numArray[0] + num1, numArray[1] + num2, cashItemSeries, false, false);
      }
    }
    this.FireUpdate();
  }

  /// <summary>
  /// Leaves ActivePointIndex and MoveWholeTool set, so the view stays activated until
  /// ProcessDeactivate is called.
  /// </summary>
  public virtual void ProcessMoveFinish()
  {
    this.movement.IsMoving = false;
    this.dataCacheTool?.OnMoveFinished();
  }

  /// <summary>
  /// Clearing the snapshot makes sure the next whole-tool drag measures from fresh point positions.
  /// </summary>
  public virtual void ProcessDeactivate()
  {
    this.movement.ActivePointIndex = -1;
    this.movement.MoveWholeTool = false;
    this.movement.PrevScreenPoints = (double[][]) null;
  }

  public virtual void ProcessClick()
  {
  }

  public virtual bool AllowProcessDoubleClick(ChartMouseNativeEventArgs e) => true;

  public virtual bool AllowTrackCursor => true;

  internal virtual void HandleMouseMove(ChartMouseNativeEventArgs e)
  {
  }

  internal virtual void HandleMouseUp(ChartMouseNativeEventArgs e)
  {
  }

  internal virtual void HandleMouseDown(ChartMouseNativeEventArgs e)
  {
    if (e.Button != NativeMouseButtons.Right)
      return;
    this.BilletIsSelectCheck(e.Location.X, e.Location.Y);
  }

  internal virtual void HandleMouseClick(ChartMouseNativeEventArgs e)
  {
  }

  /// <summary>
  /// Coordinates are truncated to int. The segment is drawn with linePen. The ray parts use rayPen,
  /// or linePen when rayPen is null. DoubleRay draws the left and right extensions as two separate
  /// lines. The highlight overlay is drawn only when highlight is true and highlightPen is given.
  /// </summary>
  public static void DrawLineWithRay(
    Graphics gr,
    ChartWindow ww,
    double xx0,
    double yy0,
    double xx1,
    double yy1,
    DrawingRayType ray,
    Pen linePen,
    Pen rayPen = null,
    bool highlight = false,
    Pen highlightPen = null)
  {
    Point point1 = new Point((int) xx0, (int) yy0);
    Point point2 = new Point((int) xx1, (int) yy1);
    DrawingHelper.DrawLine(gr, linePen, point1, point2, ww.ClientRectangle);
    if (ray != DrawingRayType.NoRay)
    {
      Point rayStart;
      Point rayEnd;
      if (ray == DrawingRayType.DoubleRay)
      {
        ToolView.CalcRayForSection(ww.ClientRectangle, DrawingRayType.LeftRay, (double) point1.X, (double) point1.Y, (double) point2.X, (double) point2.Y, out rayStart, out rayEnd);
        Pen pen = rayPen ?? linePen;
        DrawingHelper.DrawLine(gr, pen, rayStart, rayEnd, ww.ClientRectangle);
        ToolView.CalcRayForSection(ww.ClientRectangle, DrawingRayType.RightRay, (double) point1.X, (double) point1.Y, (double) point2.X, (double) point2.Y, out rayStart, out rayEnd);
        pen = rayPen ?? linePen;
        DrawingHelper.DrawLine(gr, pen, rayStart, rayEnd, ww.ClientRectangle);
      }
      else
      {
        ToolView.CalcRayForSection(ww.ClientRectangle, ray, (double) point1.X, (double) point1.Y, (double) point2.X, (double) point2.Y, out rayStart, out rayEnd);
        Pen pen = rayPen ?? linePen;
        DrawingHelper.DrawLine(gr, pen, rayStart, rayEnd, ww.ClientRectangle);
      }
    }
    if (!highlight || highlightPen == null)
      return;
    ToolView.HighlightLineWithRay(gr, ww, (double) point1.X, (double) point1.Y, (double) point2.X, (double) point2.Y, ray, highlightPen);
  }

  /// <summary>
  /// Uses the tool's general pen for both the segment and its ray extensions, without a highlight.
  /// </summary>
  public void DrawGeneralLineWithRay(
    Graphics gr,
    ChartWindow ww,
    double xx0,
    double yy0,
    double xx1,
    double yy1,
    DrawingRayType ray)
  {
    ToolView.DrawLineWithRay(gr, ww, xx0, yy0, xx1, yy1, ray, this.dataCacheTool.PenGeneral, this.dataCacheTool.PenGeneral);
  }

  protected virtual void DrawGeneralLines(Graphics gr, ChartWindow ww)
  {
  }

  /// <summary>
  /// Moves the billet's top up by the font height plus one pixel, so the text box sits above the
  /// level line at y.
  /// </summary>
  public Rectangle DrawFibonacciText(
    Graphics gr,
    ChartWindow ww,
    int x,
    int y,
    string text,
    Font font,
    Color fontColor = default (Color))
  {
    y = y - font.Height - 1;
    return this.DrawBilletWithText(gr, text, font, new Point(x, y), fontColor);
  }

  /// <summary>
  /// The text starts as fibLevel in current-culture format. points must hold at least two entries,
  /// because entries [0] and [1] are indexed.
  /// </summary>
  public static string FormatFibonacciText(double fibLevel, double[][] points, string symbol)
  {
    string text = fibLevel.ToString();
    _ = points[1][1];
    _ = points[0][1];
    return text.Replace(g.qf.낷냆(), g.qf.냐());
  }

  protected Rectangle DrawBilletWithText(
    Graphics gr,
    string Text,
    Font font,
    Point coords,
    Color fontColor = default (Color))
  {
    return this.DrawBilletWithText(gr, Text, font, coords, 0, new Point(), fontColor);
  }

  /// <summary>
  /// Empty or null text returns Rectangle.Empty and draws nothing. The box is the measured text
  /// plus 6 pixels in width and 3 in height; for example, 40×15 text gives a 46×18 billet. The
  /// highlight brush is used when the tool is selected or when the stored mouse location falls
  /// inside the rotated box. A default Color falls back to the tool's font color. The returned
  /// rectangle is the unrotated bounds.
  /// </summary>
  protected Rectangle DrawBilletWithText(
    Graphics gr,
    string Text,
    Font font,
    Point coords,
    int angle,
    Point rotationPoint,
    Color fontColor = default (Color))
  {
    if (string.IsNullOrEmpty(Text))
      return Rectangle.Empty;
    GraphicsState gstate = gr.Save();
    System.Drawing.Drawing2D.Matrix matrix = new System.Drawing.Drawing2D.Matrix();
    matrix.RotateAt((float) angle, (PointF) rotationPoint, MatrixOrder.Append);
    // Replaces the whole transform instead of adding to it. The saved state restores the previous
    // transform afterwards.
    gr.Transform = matrix;
    SizeF sizeF = gr.MeasureString(Text, font);
    int x = coords.X;
    int y = coords.Y;
    Rectangle rect = new Rectangle(x, y, (int) sizeF.Width + 6, (int) sizeF.Height + 3);
    Brush billetBrush;
    if (this.selection.CurrentState == SelectionState.Selected || ToolView.HitTestRotatedRectangle(rect, (float) angle, this.movement.MouseLocation, rotationPoint))
    {
      billetBrush = this.dataCacheTool.BilletBrushHighlight;
      this.FireUpdate();
    }
    else
      billetBrush = this.dataCacheTool.BilletBrush;
    DrawingHelper.FillRoundRectangle(gr, rect, 5, Text, billetBrush, fontColor == new Color() ? this.dataCacheTool.FontColor : fontColor, (Pen) null, false, new StringFormat(), font, RectangleEdgeFilter.All, new Point(rect.X + 3, rect.Y + 2));
    gr.Restore(gstate);
    return rect;
  }

  /// <summary>
  /// An angle of 0 uses a plain Contains. Otherwise the rectangle is turned into a path and rotated
  /// by angle degrees about rotationPoint, the same rotation DrawBilletWithText applies when
  /// drawing, and the location is tested against that path.
  /// </summary>
  public static bool HitTestRotatedRectangle(
    Rectangle bounds,
    float angle,
    Point location,
    Point rotationPoint)
  {
    if ((double) angle == 0.0)
      return bounds.Contains(location);
    using (System.Drawing.Drawing2D.Matrix matrix = new System.Drawing.Drawing2D.Matrix())
    {
      matrix.RotateAt(angle, (PointF) rotationPoint);
      using (GraphicsPath path = new GraphicsPath())
      {
        path.AddRectangle(bounds);
        path.Transform(matrix);
        return path.IsVisible(location.X, location.Y);
      }
    }
  }

  internal virtual NativeContextMenu BuildContextMenu(NativeContextMenu menu) => menu;

  /// <summary>
  /// Stretches the segment to the window edges by ray type, then draws one line with the highlight
  /// pen, so the halo covers the ray as well as the segment.
  /// </summary>
  public static void HighlightLineWithRay(
    Graphics gr,
    ChartWindow ww,
    double xx0,
    double yy0,
    double xx1,
    double yy1,
    DrawingRayType ray,
    Pen highlightPen)
  {
    Point startPoint = new Point((int) xx0, (int) yy0);
    Point endPoint = new Point((int) xx1, (int) yy1);
    ToolView.GetLineWithRayCoords(ww.ClientRectangle, startPoint, endPoint, ray, out startPoint, out endPoint);
    DrawingHelper.DrawLine(gr, highlightPen, startPoint, endPoint, ww.ClientRectangle);
  }

  /// <summary>
  /// Intersects the infinite line through the two points with the left edge (x = rect.X), the right
  /// edge (x = rect.Width), the top and the bottom, keeping only crossings strictly inside each
  /// edge. A vertical or horizontal line divides by zero in doubles and produces infinity or NaN,
  /// which fails those tests instead of throwing. In a 0,0,800,600 rectangle, (100,150)-(200,200)
  /// crosses at (0,100) and (800,500), so RightRay runs from (200,200) to (800,500).
  /// </summary>
  public static void CalcRayForSection(
    Rectangle rect,
    DrawingRayType ray,
    double xx0,
    double yy0,
    double xx1,
    double yy1,
    out Point startPoint,
    out Point endPoint)
  {
    startPoint = new Point((int) xx0, (int) yy0);
    endPoint = new Point((int) xx1, (int) yy1);
    List<Point> pointList = new List<Point>();
    double num1 = ((double) rect.X - xx0) * (yy1 - yy0) / (xx1 - xx0) + yy0;
    if (num1 > (double) rect.Y && num1 < (double) (rect.Y + rect.Height))
      pointList.Add(new Point(rect.X, (int) num1));
    double num2 = ((double) rect.Width - xx0) * (yy1 - yy0) / (xx1 - xx0) + yy0;
    if (num2 > (double) rect.Y && num2 < (double) (rect.Y + rect.Height))
      pointList.Add(new Point(rect.Width, (int) num2));
    double num3 = ((double) rect.Y - yy0) * (xx1 - xx0) / (yy1 - yy0) + xx0;
    if (num3 > (double) rect.X && num3 < (double) rect.Width)
      pointList.Add(new Point((int) num3, rect.Y));
    double num4 = ((double) (rect.Y + rect.Height) - yy0) * (xx1 - xx0) / (yy1 - yy0) + xx0;
    if (num4 > (double) rect.X && num4 < (double) rect.Width)
      pointList.Add(new Point((int) num4, rect.Y + rect.Height));
    // Unless there are exactly two crossings, for example when the line passes through a corner or
    // misses the rectangle, the outputs stay the original segment.
    if (pointList.Count != 2 || ray == DrawingRayType.NoRay)
      return;
    int x1 = 0;
    int x2 = 0;
    int y1 = 0;
    int y2 = 0;
    // RightRay, or Ray pointing right, runs from the rightmost endpoint to the rightmost crossing.
    if (ray == DrawingRayType.RightRay || ray == DrawingRayType.Ray && xx0 < xx1)
    {
      x1 = (int) (xx0 > xx1 ? xx0 : xx1);
      y1 = (int) (xx0 > xx1 ? yy0 : yy1);
      x2 = pointList[0].X > pointList[1].X ? pointList[0].X : pointList[1].X;
      y2 = pointList[0].X > pointList[1].X ? pointList[0].Y : pointList[1].Y;
    }
    // LeftRay, or Ray pointing left, runs from the leftmost endpoint to the leftmost crossing.
    if (ray == DrawingRayType.LeftRay || ray == DrawingRayType.Ray && xx0 > xx1)
    {
      x1 = (int) (xx0 < xx1 ? xx0 : xx1);
      y1 = (int) (xx0 < xx1 ? yy0 : yy1);
      x2 = pointList[0].X < pointList[1].X ? pointList[0].X : pointList[1].X;
      y2 = pointList[0].X < pointList[1].X ? pointList[0].Y : pointList[1].Y;
    }
    // A vertical Ray starts at the endpoint with the smaller y. Its end is taken from the crossing
    // list according to which of the two input points is lower.
    if (ray == DrawingRayType.Ray && xx0 == xx1)
    {
      x1 = (int) xx0;
      y1 = (int) (yy0 > yy1 ? yy1 : yy0);
      x2 = pointList[0].X;
      y2 = yy0 > yy1 ? pointList[0].Y : pointList[1].Y;
    }
    startPoint = new Point(x1, y1);
    endPoint = new Point(x2, y2);
  }

  /// <summary>
  /// Returns one segment covering the line and its ray. DoubleRay spans from the left crossing to
  /// the right crossing. LeftRay spans from the left crossing to the rightmost endpoint. RightRay
  /// spans from the right crossing to the leftmost endpoint. Ray keeps startPoint and moves only
  /// the end to the crossing. NoRay returns the inputs unchanged.
  /// </summary>
  public static void GetLineWithRayCoords(
    Rectangle rect,
    Point startPoint,
    Point endPoint,
    DrawingRayType rayType,
    out Point outStartPoint,
    out Point outEndPoint)
  {
    Point point1 = startPoint;
    Point point2 = endPoint;
    Point startPoint1;
    switch (rayType)
    {
      case DrawingRayType.DoubleRay:
        ToolView.CalcRayForSection(rect, DrawingRayType.LeftRay, (double) startPoint.X, (double) startPoint.Y, (double) endPoint.X, (double) endPoint.Y, out startPoint1, out point1);
        ToolView.CalcRayForSection(rect, DrawingRayType.RightRay, (double) startPoint.X, (double) startPoint.Y, (double) endPoint.X, (double) endPoint.Y, out startPoint1, out point2);
        break;
      case DrawingRayType.LeftRay:
        ToolView.CalcRayForSection(rect, DrawingRayType.LeftRay, (double) startPoint.X, (double) startPoint.Y, (double) endPoint.X, (double) endPoint.Y, out startPoint1, out point1);
        ToolView.CalcRayForSection(rect, DrawingRayType.RightRay, (double) startPoint.X, (double) startPoint.Y, (double) endPoint.X, (double) endPoint.Y, out point2, out startPoint1);
        break;
      case DrawingRayType.RightRay:
        ToolView.CalcRayForSection(rect, DrawingRayType.RightRay, (double) startPoint.X, (double) startPoint.Y, (double) endPoint.X, (double) endPoint.Y, out startPoint1, out point1);
        ToolView.CalcRayForSection(rect, DrawingRayType.LeftRay, (double) startPoint.X, (double) startPoint.Y, (double) endPoint.X, (double) endPoint.Y, out point2, out startPoint1);
        break;
      case DrawingRayType.Ray:
        ToolView.CalcRayForSection(rect, DrawingRayType.Ray, (double) startPoint.X, (double) startPoint.Y, (double) endPoint.X, (double) endPoint.Y, out startPoint1, out point2);
        break;
    }
    outStartPoint = point1;
    outEndPoint = point2;
  }

  public virtual void Localize() => this.dataCacheTool.Localize();

  public virtual string Title => string.Empty;

  /// <summary>
  /// Only drops the reference. Members that null-check the field (Locked, Visible, FireUpdate,
  /// ProcessNewPosition, ProcessMoveFinish, OnFinishCreationTool) still work afterwards, while the
  /// others dereference it directly and need a live tool.
  /// </summary>
  public virtual void Dispose() => this.dataCacheTool = (DataCacheTool) null;

  public virtual void OnFinishCreationTool() => this.dataCacheTool?.OnFinishCreationTool();

  public virtual void OnThemeChanged()
  {
  }

  internal virtual NativeCursors GetCursor(ChartMouseNativeEventArgs e) => NativeCursors.None;
}
