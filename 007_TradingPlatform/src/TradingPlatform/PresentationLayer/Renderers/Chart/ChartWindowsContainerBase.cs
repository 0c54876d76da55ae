/*
 * Lays out, draws and routes input for a vertical stack of chart windows plus a list of
 * container-level renderers. ResizeWindows splits the container height among the visible windows
 * in proportion to their HeightKoef weights. It saves the height and weight sum so that dragging a
 * window's header dragger can turn pixels back into weight changes. Events go to the container
 * renderers first and then to each window's renderers in list order, except cursor lookup, which
 * asks the windows first; most handlers stop at the first one that reports handling. Mouse down on
 * a dragger starts a resize, mouse move applies it, and mouse up or any key ends it.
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

public class ChartWindowsContainerBase : IDisposable
{
    public Rectangle Rectangle;
    public ChartWindow mainWindow;
    /// <summary>
    /// Index in Windows of the window whose dragger was pressed; -1 until a mouse down lands on a
    /// dragger, and ProcessMouseMove only resizes while it is above 0.
    /// </summary>
    private int _resizingWindowIndex = -1;
    /// <summary>
    /// Filled by Localize and returned by GetTooltip; they stay null until Localize has run.
    /// </summary>
    string _tooltipNormalize, _tooltipMinimize, _tooltipDecrease, _tooltipIncrease;
    /// <summary>
    /// Both brushes are assigned only in ThemeChanged, so it has to run before a non-main window
    /// header is drawn.
    /// </summary>
    protected SolidBrush elipseBrush;
    protected SolidBrush splitterBrush;
    /// <summary>
    /// Header-free pixel height and summed weight from the last ResizeWindows, used by
    /// ProcessMouseMove to convert a pixel drag into a weight delta.
    /// </summary>
    double _lastTotalHeight;
    double _lastSummKoef;

    public event Action AfterResizeWindows;
    bool _isResizing;
    /// <summary>
    /// Updated on every mouse move, so each move's delta is the increment since the previous event,
    /// not since the drag began.
    /// </summary>
    Point _lastMouseLocation;

    public List<ChartBaseRenderer> Renderers = new();
    public List<ChartWindow> Windows = new();


    public virtual void Draw(Graphics gr, object advParams = null)
    {
        for (int r = 0; r < Renderers.Count; r++)
        {
            // Container-level renderers are drawn before the windows, so window content paints
            // over them.
            Renderers[r].Draw(gr, mainWindow, this, advParams);
        }

        for (int h = 0; h < Windows.Count; h++)
        {
            // Exceptions from one window are caught here so the remaining windows in the list
            // still draw.
            try
            {
                if(!Windows[h].Visible)
                {
                    continue;
                }
                Windows[h].Draw(gr, this, advParams);

                if (Windows[h].HeaderVisible)
                {
                    Rectangle orig, text, dragger;
                    Windows[h].GetWindowHeaderRectangle(out orig, out text, out dragger);

                    if (!Windows[h].IsMainWindow)
                    {
                        // The smoothing mode is saved so that only the three grip dots are
                        // antialiased; it is restored afterwards.
                        var s = gr.SmoothingMode;
                        var h1 = dragger;
                        gr.FillRectangle(splitterBrush, h1);

                        gr.SmoothingMode = SmoothingMode.AntiAlias;
                        // Three 3x3 dots at X offsets -1, -5 and +3 from the dragger's horizontal
                        // middle; for a 200 px wide dragger they start at X 99, 95 and 103.
                        gr.FillEllipse(elipseBrush, new Rectangle(dragger.Width / 2 - 1, dragger.Y, 3, 3));
                        gr.FillEllipse(elipseBrush, new Rectangle(dragger.Width / 2 - 5, dragger.Y, 3, 3));
                        gr.FillEllipse(elipseBrush, new Rectangle(dragger.Width / 2 + 3, dragger.Y, 3, 3));
                        gr.SmoothingMode = s;
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }

    public virtual void LayoutWindows()
    {
        ResizeWindows(Rectangle.Height);
    }
    public virtual void CalculateMinMax()
    {
        for (int h = 0; h < Windows.Count; h++)
        {
            Windows[h].CalculateMinMax();
        }
    }

    /// <summary>
    /// Each visible window gets its header height plus a body height of HeightKoef * bodyPixels /
    /// summKoef, and the windows are stacked from Y = 0 in list order. Example: totalH 600 with two
    /// headers of 20 leaves 560; weights 2 and 1 give bodies of round(373.33) = 373 and
    /// round(186.67) = 187, so the heights are 393 and 207.
    /// </summary>
    protected void ResizeWindows(int totalH)
    {
        double summKoef = 0;
        for (int h = 0; h < Windows.Count; h++)
        {
            if (Windows[h].Visible)
            {
                if (Windows[h].HeaderVisible)
                {
                    totalH -= Windows[h].HeaderHeight;
                }

                // Collapsed windows keep their header but add no weight, so their share is spread
                // over the expanded windows.
                if(!Windows[h].Collapsed)
                {
                    summKoef += Windows[h].HeightKoef;
                }
            }
        }
        int nextY = 0;
        // Pixels-per-weight is stored inverted: koef is weight per pixel, so dividing a weight by
        // it yields pixels.
        double koef = summKoef / totalH;
        for (int h = 0; h < Windows.Count; h++)
        {
            Windows[h].Rectangle.X = 0;
            Windows[h].Rectangle.Width = Rectangle.Width;
            var r = Windows[h];
            // Hidden windows still get a Y and a zero height, so later windows stay packed
            // directly below the previous visible one.
            r.Rectangle.Y = nextY;
            if (r.Visible)
            {
                r.Rectangle.Height = (Windows[h].Collapsed ? 0 : (int)Math.Round(r.HeightKoef / koef)) + (Windows[h].HeaderVisible ? Windows[h].HeaderHeight : 0);
            }
            else
            {
                r.Rectangle.Height = 0;
            }

            nextY += r.Rectangle.Height;
            r.OnLayout(null);
        }

        _lastTotalHeight = totalH;
        _lastSummKoef = summKoef;

        // Listeners run after every window has received OnLayout with its final rectangle.
        CallAfterResizeWindows();
    }

    protected void CallAfterResizeWindows()
    {
        if(AfterResizeWindows != null)
        {
            AfterResizeWindows();
        }
    }

    public virtual bool ProcessMouseMove(ChartMouseNativeEventArgs e)
    {
        try
        {
            bool process = false;
            // Every container renderer sees the move (results are OR-ed rather than returning
            // early), and the windows are only consulted when none of them handled it.
            for (int n = 0; n < Renderers.Count; n++)
            {
                process |= Renderers[n].ProcessMouseMove(e);
            }

            if (process)
            {
                return process;
            }

            for (int i = 0; i < Windows.Count; i++)
            {
                foreach (var br in Windows[i].GetAllRenderers)
                {
                    process = br.ProcessMouseMove(e);
                    if (process)
                    {
                        return process;
                    }
                }

                // This check runs inside the window loop, so the same drag step can be applied
                // once per window when no window renderer handles the move.
                if (_isResizing && Windows.Count > 1 && _resizingWindowIndex > 0)
                {
                    int delta = e.Location.Y - _lastMouseLocation.Y;
                    // Dragging a collapsed window's dragger upward expands it again before weights
                    // are moved.
                    if (Windows[_resizingWindowIndex].Collapsed && delta < 0)
                    {
                        Windows[_resizingWindowIndex].Collapsed = false;
                    }

                    // The pixel delta becomes a weight delta scaled by the last weight-per-pixel
                    // ratio and divided by the window count. Example: weights summing to 3 over
                    // 600 px, a 20 px drag and 3 windows give d = 3 * (20 / 600) / 3 ≈ 0.033.
                    double d = _lastSummKoef * (delta / _lastTotalHeight) / Windows.Count;

                    // i1 walks down from the dragged window to the first expanded window below it;
                    // i2 walks up to the first expanded window above it. They are the two windows
                    // that trade weight.
                    int i1 = _resizingWindowIndex;
                    while (Windows.Count > i1 && Windows[i1].Collapsed)
                    {
                        i1++;
                    }

                    int i2 = _resizingWindowIndex - 1;
                    while (Windows[i2].Collapsed)
                    {
                        i2--;
                    }

                    // No expanded window below means there is nothing to shrink, so the move is
                    // reported as handled without changing weights.
                    if (i1 == Windows.Count || i1 == i2)
                    {
                        return true;
                    }

                    // Dragging down (positive d) shrinks the lower window and grows the upper one;
                    // dragging up does the reverse. A window whose weight would go negative is
                    // clamped to 0 and collapsed.
                    Windows[i1].HeightKoef -= d;
                    if (Windows[i1].HeightKoef < 0)
                    {
                        Windows[i1].HeightKoef = 0;
                        Windows[i1].Collapsed = true;
                    }
                    Windows[i2].HeightKoef += d;
                    if (Windows[i2].HeightKoef < 0)
                    {
                        // The main window is never collapsed by a drag: both changes are undone
                        // and the resize is stopped.
                        if (Windows[i2].IsMainWindow)
                        {
                            Windows[i1].HeightKoef += d;
                            Windows[i2].HeightKoef -= d;

                            _isResizing = false;
                        }
                        else
                        {
                            Windows[i2].HeightKoef = 0;
                            Windows[i2].Collapsed = true;
                        }
                    }
                    // Relayout recomputes the rectangles from the new weights and refreshes
                    // _lastSummKoef, and NeedRedraw asks the caller to repaint.
                    LayoutWindows();
                    e.NeedRedraw = true;
                }
            }
        }
        finally
        {
            _lastMouseLocation = e.Location;
        }
        return false;
    }

    public virtual bool ProcessChartDragging(ChartMouseNativeEventArgs e)
    {
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                var process = br.ProcessChartDragging(e);
                if (process)
                {
                    return process;
                }
            }
        }
        return false;
    }
    public virtual bool ProcessMouseDown(ChartMouseNativeEventArgs e)
    {
        bool process = false;
        for (int n = 0; n < Renderers.Count; n++)
        {
            process = Renderers[n].ProcessMouseDown(e);
            if (process)
            {
                return process;
            }
        }

        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                process = br.ProcessMouseDown(e);
                if (process)
                {
                    return process;
                }
            }
            // After the window's renderers decline, a press inside a non-main window's dragger
            // starts a resize for that window and is reported as handled.
            if (!Windows[i].IsMainWindow)
            {
                Rectangle orig, text, dragger;
                Windows[i].GetWindowHeaderRectangle(out orig, out text, out dragger);

                if (dragger.Contains(e.Location))
                {
                    _lastMouseLocation = e.Location;

                    _isResizing = true;
                    _resizingWindowIndex = i;
                    return true;
                }
            }
        }

        return process;
    }

    public virtual bool ProcessMouseUp(ChartMouseNativeEventArgs e)
    {
        // Releasing the mouse always ends a resize, even when a renderer consumes the event.
        _isResizing = false;

        bool process = false;

        for (int n = 0; n < Renderers.Count; n++)
        {
            process = Renderers[n].ProcessMouseUp(e);
            if (process)
            {
                return process;
            }
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                process = br.ProcessMouseUp(e);
                if (process)
                {
                    return process;
                }
            }
        }
        return process;
    }

    public virtual void OnKeyDown(NativeKeyEventArgs e)
    {
        // Key presses and releases also cancel any resize in progress; every renderer receives the
        // key, with no early exit.
        _isResizing = false;
        for (int n = 0; n < Renderers.Count; n++)
        {
            Renderers[n].OnKeyDown(e);
        }

        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                br.OnKeyDown(e);
            }
        }
    }

    public virtual void OnKeyUp(NativeKeyEventArgs e)
    {
        _isResizing = false;
        for (int n = 0; n < Renderers.Count; n++)
        {
            Renderers[n].OnKeyUp(e);
        }

        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                br.OnKeyUp(e);
            }
        }
    }

    public virtual bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
    {
        bool process = false;
        for (int n = 0; n < Renderers.Count; n++)
        {
            process = Renderers[n].ProcessMouseDoubleClick(e);
            if (process)
            {
                return process;
            }
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                process = br.ProcessMouseDoubleClick(e);
                if (process)
                {
                    return process;
                }
            }

            if (!Windows[i].IsMainWindow)
            {
                // r, h and d receive the whole header, its text area and its dragger, in that
                // order.
                Rectangle r, h, d;
                Windows[i].GetWindowHeaderRectangle(out r, out h, out d);

                // A double click on the header text is consumed without changing the window.
                if (h.Contains(e.Location))
                {
                    return true;
                }

                // A double click on the dragger, or within 4 px of its top edge, toggles Collapsed
                // and relays out; the loop then continues rather than returning true.
                if (d.Contains(e.Location) || Math.Abs(e.Location.Y - d.Y) <= 4)
                {
                    Windows[i].Collapsed = !Windows[i].Collapsed;
                    LayoutWindows();
                }
            }
        }
        return process;
    }

    public virtual bool ProcessMouseClick(ChartMouseNativeEventArgs e)
    {
        bool process = false;
        for (int n = 0; n < Renderers.Count; n++)
        {
            process = Renderers[n].ProcessMouseClick(e);
            if (process)
            {
                return process;
            }
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                process = br.ProcessMouseClick(e);
                if (process)
                {
                    return process;
                }
            }
        }
        return process;
    }


    public virtual bool ProcessMouseWheel(NativeMouseEventArgs e)
    {
        bool process = false;
        for (int n = 0; n < Renderers.Count; n++)
        {
            process = Renderers[n].ProcessMouseWheel(e);
            if (process)
            {
                return process;
            }
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                process = br.ProcessMouseWheel(e);
                if (process)
                {
                    return process;
                }
            }
        }
        return process;
    }

    public virtual void ProcessMouseEnter(NativeMouseEventArgs e)
    {
        for (int n = 0; n < Renderers.Count; n++)
        {
            Renderers[n].ProcessMouseEnter(e);
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                br.ProcessMouseEnter(e);
            }
        }
    }

    public virtual void ProcessMouseLeave(NativeMouseEventArgs e)
    {
        for (int n = 0; n < Renderers.Count; n++)
        {
            Renderers[n].ProcessMouseLeave(e);
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                br.ProcessMouseLeave(e);
            }
        }
    }

    public virtual NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
    {
        NativeContextMenu menu = null;
        for (int n = 0; n < Renderers.Count; n++)
        {
            menu = Renderers[n].GetContextMenu(e, chart);
            if (menu != null)
            {
                return menu;
            }
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                menu = br.GetContextMenu(e, chart);
                if (menu != null)
                {
                    return menu;
                }
            }
        }
        return menu;
    }

    /// <summary>
    /// Unlike the other lookups, windows and their header areas are asked before the container
    /// renderers, so header cursors take precedence over them.
    /// </summary>
    public virtual NativeCursors GetCursor(ChartMouseNativeEventArgs e)
    {
        NativeCursors cur = NativeCursors.None;
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                cur = br.GetCursor(e);
                if (cur != NativeCursors.None)
                {
                    return cur;
                }
            }

            if (!Windows[i].IsMainWindow)
            {
                Rectangle r, h, d;
                Windows[i].GetWindowHeaderRectangle(out r, out h, out d);

                if (h.Contains(e.Location))
                {
                    // The header text area shows a hand cursor and the dragger shows a horizontal
                    // split cursor.
                    return NativeCursors.Hand;
                }
                if (d.Contains(e.Location))
                {
                    return NativeCursors.HSplit;
                }
            }

        }
        for (int n = 0; n < Renderers.Count; n++)
        {
            cur = Renderers[n].GetCursor(e);
            if (cur != NativeCursors.None)
            {
                return cur;
            }
        }

        return cur;
    }

    public virtual string GetTooltip(ChartMouseNativeEventArgs e)
    {
        string tooltip = null;
        for (int n = 0; n < Renderers.Count; n++)
        {
            tooltip = Renderers[n].GetToolTip(e);
            if (tooltip != null)
            {
                return tooltip;
            }
        }
        for (int i = 0; i < Windows.Count; i++)
        {
            foreach (var br in Windows[i].GetAllRenderers)
            {
                tooltip = br.GetToolTip(e);
                if (tooltip != null)
                {
                    return tooltip;
                }
            }

            if (!Windows[i].IsMainWindow)
            {
                Rectangle r, h, d;
                Windows[i].GetWindowHeaderRectangle(out r, out h, out d);

                if (h.Contains(e.Location))
                {
                    // Header tooltips depend on the collapsed state: the text area offers
                    // normalize or minimize, and the dragger area (including 4 px around its top)
                    // offers decrease or increase.
                    return Windows[i].Collapsed ? _tooltipNormalize : _tooltipMinimize;
                }
                if (d.Contains(e.Location) || Math.Abs(e.Location.Y - d.Y) <= 4)
                {
                    return Windows[i].Collapsed ? _tooltipDecrease : _tooltipIncrease;
                }
            }

        }
        return tooltip;
    }

    public virtual void Dispose()
    {
        // Owned renderers and windows are disposed and both lists are cleared, so the container
        // holds no children afterwards.
        mainWindow = null;
        for (int n = 0; n < Renderers.Count; n++)
        {
            Renderers[n].Dispose();
        }
        Renderers.Clear();

        for (int i = 0; i < Windows.Count; i++)
        {
            Windows[i].Dispose();
        }
        Windows.Clear();
    }

    public virtual void ThemeChanged(bool applyToTable)
    {
        // New brushes are built from the selected theme on every call, before the windows and
        // renderers apply the theme themselves.
        elipseBrush = new SolidBrush(Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        splitterBrush = new SolidBrush(Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor);

        for (int i = 0; i < Windows.Count; i++)
        {
            Windows[i].ThemeChanged(applyToTable);
        }

        for (int i = 0; i < Renderers.Count; i++)
        {
            Renderers[i].ThemeChanged(applyToTable);
        }
    }


    public void Localize()
    {
        for (int i = 0; i < Windows.Count; i++)
        {
            Windows[i].Localize();
        }

        for (int i = 0; i < Renderers.Count; i++)
        {
            Renderers[i].Localize();
        }

        // Tooltip texts are looked up by the enum member names in the ChartWindowTextMenu
        // category.
        _tooltipMinimize = TradingPlatform.BusinessLayer.loc._(ChartWindowTextEnum.Minimize.ToString(), (string)null, Category.ChartWindowTextMenu);
        _tooltipNormalize = TradingPlatform.BusinessLayer.loc._(ChartWindowTextEnum.Normalize.ToString(), (string)null, Category.ChartWindowTextMenu);
        _tooltipDecrease = TradingPlatform.BusinessLayer.loc._(ChartWindowTextEnum.Decrease.ToString(), (string)null, Category.ChartWindowTextMenu);
        _tooltipIncrease = TradingPlatform.BusinessLayer.loc._(ChartWindowTextEnum.Increase.ToString(), (string)null, Category.ChartWindowTextMenu);
    }

    /// <summary>
    /// The base container reserves no height for an X scale.
    /// </summary>
    public virtual int GetXScaleHeight()
    {
        return 0;
    }
}
