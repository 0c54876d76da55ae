/*
 * Previews a chart tool while it is being drawn, and turns mouse input into tool points through an
 * INewToolStrategy. Every handler first calls IsToolActiveInWindow, which needs a current tool and
 * a window matching the strategy's ToolWindow. When ToolWindow is null, the window last seen by
 * ProcessMouseMove is used instead. Mouse down adds a point and records startPoint. Mouse up adds
 * another point only after a drag larger than Eps or for single-point tools, and a right click
 * cancels. Draw builds a ToolView for the current tool and paints it clipped to the window,
 * locking the strategy just as ProcessMouseMove does around position updates.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Implements drawing instrument (tool) on graphics context of given chart.
    /// Handle mouse events when it needed to draw new tool on graphics
    /// </summary>
    public class ChartNewToolRenderer : ChartBaseRenderer, ISnapToCandle
    {
        /// <summary>
        /// Cached preview geometry, rebuilt in Draw when the strategy's tool changes or there are
        /// fewer screen points than PointLevel, and disposed once the strategy has no tool.
        /// </summary>
        ToolView _toolView;
        INewToolStrategy _strategy;
        public bool StayInDrawingMode;
        /// <summary>
        /// Set on a successful left mouse down and compared in ProcessMouseUp to tell a click from
        /// a drag.
        /// </summary>
        Point startPoint;
        /// <summary>
        /// The drag threshold is the sum of the X and Y offsets. From (10,10), releasing at (11,12)
        /// gives 3, which exceeds 2 and adds a point, while (11,11) gives 2 and adds none.
        /// </summary>
        const int Eps = 2;
        /// <summary>
        /// Fallback window for IsToolActiveInWindow when the strategy has no ToolWindow, updated on
        /// every mouse move.
        /// </summary>
        ChartWindow _currentWindow;
        /// <summary>
        /// Position at which single-stroke drawing last added a point, used to space those points
        /// out.
        /// </summary>
        Point _lastPoint;
        /// <summary>
        /// New tool geometry representation
        /// </summary>
        public ToolView ToolView
        {
            get { return _toolView; }
        }
        /// <summary>
        /// Currently displayed chart tool
        /// </summary>
        public DataCacheTool NewToolStrategy_CurrentTool
        {
            get { return _strategy?.CurrentTool; }
        }
        /// <summary>
        /// Creates instance of ChartNewToolRenderer class
        /// </summary>
        /// <param name="strategy">New tool needed for drawing</param>
        public ChartNewToolRenderer(INewToolStrategy strategy)
        {
            _strategy = strategy;
        }
        internal bool IsToolActiveInWindow(IChartWindow window, Point mousePos)
        {
            if (_strategy.CurrentTool == null || window == null)
                return false;
            if ((_strategy.ToolWindow ?? _currentWindow) != window)
                return false;
            // Point.Empty skips the containment test, which is how Draw checks only the tool and
            // the window.
            if (mousePos != System.Drawing.Point.Empty && !window.ClientRectangle.Contains(mousePos))
                return false;
            return true;
        }
        /// <summary>
        /// Draw new tool on passed graphics
        /// </summary>
        /// <param name="gr">Graphics context to use for drawing</param>
        /// <param name="window">window graphics container</param>
        /// <param name="windowsContainer">container for all graphics containers</param>
        /// <param name="advParams">additional draw parameters</param>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!IsToolActiveInWindow(window, System.Drawing.Point.Empty))
            {
                // The view is disposed only when the strategy has no tool. A tool that is active
                // in another window keeps its cached view.
                if (_strategy.CurrentTool == null)
                {
                    if (_toolView != null)
                    {
                        _toolView.Dispose();
                        _toolView = null;
                    }
                }
                return;
            }

            ChartRendererDrawingAdvancedParams par = (ChartRendererDrawingAdvancedParams)advParams;
            ChartCashItemSeries series = par.MainPriceRenderer.Series as ChartCashItemSeries;
            if (series == null)
                return;
            // The view is rebuilt when it is missing, belongs to an older tool, or has fewer
            // screen points than the tool's PointLevel.
            if (_toolView == null || _toolView.dataCacheTool != _strategy.CurrentTool || _toolView.screenPoints.Length < _toolView.dataCacheTool.PointLevel)
            {
                _toolView = ToolView.CreateToolView(_strategy.CurrentTool, -1);
                _toolView.Selection.CurrentState = SelectionState.Hovered;
            }
            gr.SmoothingMode = SmoothingMode.AntiAlias;

            gr.SetClip(window.ClientRectangle);
            try
            {
                lock (_strategy)
                {
                    // Only the main window gets the price series for point mapping, and other
                    // windows pass null.
                    _toolView.UpdateScreenPoints(window, (par.EvnorixChart.MainWindow == window) ? (ChartCashItemSeries)series : null);

                    // The view is drawn only if the first screen point lies strictly within plus
                    // or minus 999999999.9999999 on both axes and the first data point's first
                    // coordinate is positive.
                    if (_toolView.screenPoints[0][0] < 999999999.9999999 && _toolView.screenPoints[0][1] < 999999999.9999999 && _toolView.screenPoints[0][0] > -999999999.9999999 && _toolView.screenPoints[0][1] > -999999999.9999999)
                    {
                        if (!(_toolView.dataCacheTool.Points[0][0] <= 0))
                        {
                            _toolView.Draw(gr, window, par);
                        }

                    }
                }
            }
            catch (Exception e)
            {
                // Exceptions are logged, and execution continues, so the clip and smoothing below
                // are still reset.
                Core.Instance.Loggers.Log(e);
            }
            gr.ResetClip();
            gr.SmoothingMode = SmoothingMode.None;
        }
        /// <summary>
        /// Executes operations at the end of mouse left button clicking 
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            if (!IsToolActiveInWindow(e.Window, e.Location))
                return false;
            if (e.Button == MouseButtons.Left)
            {
                Point mp = e.Location;
                var currentTool = _strategy.CurrentTool;
                // Single-point tools always add a point on release. Other tools add one only when
                // the pointer moved more than Eps since mouse down, and the last argument is true
                // for single-stroke tools.
                if (Math.Abs(mp.X - startPoint.X) + Math.Abs(mp.Y - startPoint.Y) > Eps || (currentTool != null && currentTool.MaxPointsCount == 1))
                    _strategy.AddPoint(e, StayInDrawingMode, currentTool.DrawingCreationType == DrawingCreationType.SingleStroke);

                return true;
            }
            else if (e.Button == MouseButtons.Right)
            {
                _strategy.Cancel();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Executes operations at the beginning of mouse left button clicking 
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            if (!IsToolActiveInWindow(e.Window, e.Location))
                return false;

            if (e.Button == MouseButtons.Left)
            {
                var currentTool = _strategy.CurrentTool;
                // Single-point tools are not given a point here, since ProcessMouseUp adds it. For
                // other tools the result of AddPoint decides whether the event is consumed.
                if ((currentTool != null && currentTool.MaxPointsCount == 1) || _strategy.AddPoint(e, StayInDrawingMode, false))
                {
                    startPoint = e.Location;

                    if (this.ToolView != null && e.Window != null)
                    {
                        var vmr = ((ChartWindow)e.Window).GetRenderer<ChartMainPriceRenderer>();
                        // Additional points are refreshed against the window's main price series
                        // right after the new point is placed.
                        this.ToolView.UpdateAdditionalPoints(e.Window as ChartWindow, -1, vmr?.Series as ChartCashItemSeries);
                    }
                    return true;
                }
            }
            else if (e.Button == MouseButtons.Right && _strategy.CurrentTool != null)
            {
                // A right press is consumed while a tool exists, so the matching mouse up can
                // cancel the drawing.
                return true;
            }
            return false;
        }
        /// <summary>
        /// Executes operations with changing mouse pointer location.
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            // The window is stored before the activity check, so moving the pointer into a window
            // makes it the fallback tool window.
            _currentWindow = e.Window as ChartWindow;
            if (!IsToolActiveInWindow(_currentWindow, e.Location))
                return false;

            var location = e.Location;
            if (!ChartToolRenderer.IsPointInsideWindow(_currentWindow, location.X, location.Y))
                return false;

            var currentTool = _strategy.CurrentTool;
            if (currentTool != null && currentTool.DrawingCreationType == DrawingCreationType.SingleStroke &&
                e.Button == MouseButtons.Left)
            {
                var mp = e.Location;
                // While the left button is held, a single-stroke tool gets a new point once the
                // pointer moves more than 10 px on either axis. From (100,100), (105,111)
                // qualifies because Y changed by 11.
                if (Math.Abs(mp.X - _lastPoint.X) > 10 || Math.Abs(mp.Y - _lastPoint.Y) > 10)
                {
                    _strategy.AddPoint(e, StayInDrawingMode, false);
                    _lastPoint = mp;

                    // A null tool after AddPoint means the stroke has finished, so a redraw is
                    // requested and position tracking is skipped.
                    if (_strategy.CurrentTool == null)
                    {
                        e.NeedRedraw = true;
                        return true;
                    }
                }
            }

            lock (_strategy)
            {

                // When the strategy rejects the position, the event is reported unhandled and no
                // redraw is requested.
                if (!_strategy.ProcessPosition(e))
                {
                    return false;
                }

                if (_currentWindow != null && this.ToolView != null)
                {
                    var mpr = _currentWindow.GetRenderer<ChartMainPriceRenderer>();
                    this.ToolView.UpdateAdditionalPoints(_currentWindow, -1, mpr?.Series as ChartCashItemSeries);
                }
            }

            e.NeedRedraw = true;
            return true;
        }

        public void ApplyNewSnapMode(bool useSnap)
        {
            // Snap mode is forwarded only when the strategy supports snapping, and it is ignored
            // otherwise.
            if (_strategy is ISnapToCandle strategySnap)
                strategySnap.ApplyNewSnapMode(useSnap);
        }
    }
}
