/*
 * Lets the user drag the shared borders between panels laid out in a window's grid, and writes
 * each drag back to the panels' relative margins. After the first render, each direct child grid
 * that holds a native control gets a transparent rectangle bound to that grid's size and margin,
 * and one accent-colored line overlay is added on top. A mouse press near a panel edge picks the
 * held panel and side. It then collects the panels that the drag will resize (with Ctrl, only the
 * pressed one) and limits the line's travel using minimum panel sizes and the nearest neighboring
 * edges. Mouse moves shift the line within that range and turn its pixel offset into percentage
 * margin changes; release resets the line and cursor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using TradingPlatform.PresentationLayer.Plugins;
using WPFChromiumCreator;

namespace WPFCreator
{
    /// <summary>
    /// Resizing attaches only when the window content is a Grid whose direct children are Grids
    /// tagged with a WPFLayout; other layouts leave the window without resizing.
    /// </summary>
    internal class BindResizableWindow : MitanoWPFWindow
    {
        #region Enums and data
        /// <summary>
        /// Resize is set only after a press found at least one panel to resize; mouse moves do
        /// nothing while the mode is None.
        /// </summary>
        private enum Mode
        {
            None,
            Resize
        }
        /// <summary>
        /// Left and Right are vertical edges that move along X, and Top and Bottom are horizontal
        /// edges that move along Y; None means no edge is near the pointer.
        /// </summary>
        private enum ResizingSide
        {
            None,
            Left,
            Top,
            Right,
            Bottom
        }
        /// <summary>
        /// Per-panel state: Rect and Side are recomputed on every press, Resizable marks the panels
        /// the current drag updates, and ClickingArea is the transparent rectangle laid over the
        /// panel for hover detection.
        /// </summary>
        private class ControlHolder
        {
            public Rect Rect;
            public bool Resizable;
            public ResizingSide Side;
            public WPFLayout Layout;
            public System.Windows.Shapes.Rectangle ClickingArea;
        }
        /// <summary>
        /// Overlay that draws one straight segment from (X1,Y1) to (X2,Y2) in window coordinates
        /// and keeps its moving coordinate between min and max.
        /// </summary>
        private class ResizingLine : FrameworkElement
        {
            public double X1 { get; set; }
            public double X2 { get; set; }
            public double Y1 { get; set; }
            public double Y2 { get; set; }
            /// <summary>
            /// Travel range along the axis the line moves on; Reset restores 0 and MaxValue, which
            /// leaves the range effectively open.
            /// </summary>
            public double min = 0;
            public double max = Double.MaxValue;
            public Pen Stroke { get; set; }

            public double StrokeThickness { get; private set; }
            private ResizingSide orientation;
            public ResizingSide Orientation
            {
                get { return orientation; }
                // Caches the two axis flags together with the side so they always match
                // Orientation.
                set { isVertical = IsVerticalSide(value); isHorizontal = IsHorizontalSide(value); orientation = value; }
            }
            public bool isVertical { get; private set; }
            public bool isHorizontal { get; private set; }

            /// <summary>
            /// Top-left alignment makes drawing coordinates start at the window origin, and
            /// clipping keeps the stroke inside bounds that are later bound to the window size.
            /// </summary>
            public ResizingLine(System.Windows.Media.Color color, double thickness)
            {
                HorizontalAlignment = HorizontalAlignment.Left;
                VerticalAlignment = VerticalAlignment.Top;
                Stroke = new Pen(new SolidColorBrush(color), thickness);
                RenderOptions.SetCachingHint(Stroke, CachingHint.Cache);
                RenderOptions.SetBitmapScalingMode(Stroke, BitmapScalingMode.LowQuality);
                StrokeThickness = thickness;
                ClipToBounds = true;
            }
            /// <summary>
            /// Only the coordinate across the line changes, and the line's length stays as Set or
            /// the stretching left it. Within EDGE_OFFSET of a limit it snaps to that limit: with
            /// min 3, max 500 and EDGE_OFFSET 3, X 498 gives 500, X 5 gives 3 and X 200 gives 200.
            /// With orientation None nothing moves, but the line is still redrawn.
            /// </summary>
            public void Move(System.Windows.Point newPos)
            {
                if (IsVerticalSide(Orientation))
                {
                    if (newPos.X + EDGE_OFFSET > max) { X1 = X2 = max; }
                    else if (newPos.X < min + EDGE_OFFSET) { X1 = X2 = min; }
                    else { X1 = X2 = newPos.X; }
                }
                else if (IsHorizontalSide(Orientation))
                {
                    if (newPos.Y + EDGE_OFFSET > max) { Y1 = Y2 = max; }
                    else if (newPos.Y < min + EDGE_OFFSET) { Y1 = Y2 = min; }
                    else { Y1 = Y2 = newPos.Y; }
                }
                InvalidateVisual();
            }
            /// <summary>
            /// Copies the starting edge and range without redrawing; the next Move calls
            /// InvalidateVisual. Orientation is set last so its setter refreshes the axis flags.
            /// </summary>
            public void Set(System.Windows.Shapes.Line l, ResizingSide orientation, double min, double max)
            {
                X1 = l.X1;
                X2 = l.X2;
                Y1 = l.Y1;
                Y2 = l.Y2;

                this.min = min;
                this.max = max;

                Orientation = orientation;
            }
            /// <summary>
            /// Collapses the line to a point at the origin and clears the orientation, so Move and
            /// the overlap test ignore it until the next Set.
            /// </summary>
            public void Reset()
            {
                X1 = 0.0;
                X2 = 0.0;
                Y1 = 0.0;
                Y2 = 0.0;
                min = 0.0;
                max = double.MaxValue;
                Orientation = ResizingSide.None;
                InvalidateVisual();
            }
            /// <summary>
            /// Uses whatever pen Stroke holds at render time, so a pen replaced on theme change
            /// appears at the next redraw.
            /// </summary>
            protected override void OnRender(DrawingContext drawingContext)
            {
                drawingContext.DrawLine(Stroke, new System.Windows.Point(X1, Y1), new System.Windows.Point(X2, Y2));
            }
        }
        #endregion
        private const double LINE_WIDTH = 2.0;
        /// <summary>
        /// These defaults are in device-independent units and AttachResizingControls multiplies
        /// them by the display scale; being static, they are shared by all instances.
        /// </summary>
        private static double EDGE_OFFSET = 3;
        private static double MIN_WIDTH = 20;
        private static double MIN_HEIGHT = 20;

        /// <summary>
        /// Deferred LINQ query over controlHolders filtered by Resizable, re-evaluated on every
        /// mouse move.
        /// </summary>
        private IEnumerable<ControlHolder> resizingControls;
        private Mode mouseMode = Mode.None;
        private HashSet<ControlHolder> controlHolders;
        private ResizingLine resizingLine;
        private Grid mainGrid;
        /// <summary>
        /// Device transform captured at attach time; its M11 and M22 are the horizontal and
        /// vertical display scale factors.
        /// </summary>
        private System.Windows.Media.Matrix scaleMatrix;
        private bool controlsAttached = false;
        private Rect mainGridRect;
        /// <summary>
        /// Inset of 3 on each side plus 20 more at the top. It bounds the line's travel, marks a
        /// dead zone near the window border in GetEdgeOrientation, and is passed along whenever a
        /// margin is written back.
        /// </summary>
        private readonly NativeThickness bindPanelClientRectangle;

        /// <summary>
        /// Read once per press; with Ctrl held only the pressed panel is resized instead of every
        /// panel along the same edge.
        /// </summary>
        private bool WithKeyModifier => Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl);
        /// <summary>
        /// Percent per pixel of the window's actual size, set when a drag starts: a 400 px wide
        /// window gives kW 0.25, so a 20 px move changes a margin by 5.
        /// </summary>
        double kW;
        double kH;

        public BindResizableWindow(NativeWindowParameters windowParameters) : base(windowParameters)
        {
            VerticalAlignment = System.Windows.VerticalAlignment.Top;
            HorizontalAlignment = System.Windows.HorizontalAlignment.Left;
            bindPanelClientRectangle = new NativeThickness(3, 3 + 20, 3, 3);
        }
        /// <summary>
        /// Attaching waits for rendered content so actual sizes and a presentation source exist.
        /// The flag stops a second attach on later renders.
        /// </summary>
        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            if(!controlsAttached)
                AttachResizingControls();
        }

        #region Attach, move, calc
        /// <summary>
        /// Builds the hit rectangles, holders and overlay line, subscribes the mouse handlers, then
        /// scales the size constants to device units.
        /// </summary>
        private void AttachResizingControls()
        {
            mainGrid = Content as Grid;
            if (mainGrid == null) return;

            var resizableIControls = GetAllResizibleControls(mainGrid);
            // Resizing needs at least two panels; with fewer, nothing is attached and the flag
            // stays false, so a later OnContentRendered tries again.
            if (resizableIControls.Count < 2) { return; }

            controlHolders = new HashSet<ControlHolder>();
            var transparentBrush = System.Windows.Media.Brushes.Transparent;
            foreach (var control in resizableIControls.Keys)
            {
                // Controls that are not FrameworkElements or have no parent are skipped, while a
                // parent that is not a Grid throws.
                if (control is FrameworkElement fe && fe.Parent != null)
                {
                    var grid = fe.Parent as Grid;
                    if (grid == null) { throw new ArgumentNullException("Control doesn't have grid!"); }

                    // The rectangle follows the panel grid's Width, Height and Margin through
                    // bindings. With no fill, only its transparent stroke of LINE_WIDTH takes
                    // mouse hits, so hovering the panel border fires the cursor handler.
                    var rect = new Rectangle { StrokeThickness = (double)LINE_WIDTH, Margin = grid.Margin, Width = grid.ActualWidth, Height = grid.ActualHeight, Stroke = transparentBrush };
                    rect.SetBinding(Rectangle.WidthProperty, new Binding("Width") { Source = grid });
                    rect.SetBinding(Rectangle.HeightProperty, new Binding("Height") { Source = grid });
                    rect.SetBinding(Rectangle.MarginProperty, new Binding("Margin") { Source = grid });
                    rect.IsMouseDirectlyOverChanged += Rect_IsMouseDirectlyOverChanged;

                    // Added after the panels, so it is drawn and hit-tested above them.
                    mainGrid.Children.Add(rect);

                    var holder = new ControlHolder
                    {
                        Layout = resizableIControls[control],
                        ClickingArea = rect,
                    };
                    controlHolders.Add(holder);
                }
            }

            // The line takes the theme accent color, is bound to the window size and is added last
            // so it sits above every hit rectangle.
            resizingLine = new ResizingLine(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor.ToWpfColor(), (double)LINE_WIDTH);
            resizingLine.SetBinding(WidthProperty, new Binding("Width") { Source = this });
            resizingLine.SetBinding(HeightProperty, new Binding("Height") { Source = this });
            mainGrid.Children.Add(resizingLine);

            MouseDown += Container_MouseLeftButtonDown;
            MouseUp += Container_MouseLeftButtonUp;
            MouseMove += Container_MouseMove;

            // Needs the window's presentation source, which exists once content has rendered; at
            // scale 1.5, MIN_WIDTH becomes 30 and EDGE_OFFSET 4.5.
            scaleMatrix = PresentationSource.FromVisual(this).CompositionTarget.TransformToDevice;
            MIN_WIDTH = 20 * scaleMatrix.M11;
            MIN_HEIGHT = 20 * scaleMatrix.M22;
            EDGE_OFFSET = 3 * scaleMatrix.M11;
            mainGridRect = GetAbsolutePlacement(this, scaleMatrix, mainGrid);

            controlsAttached = true;
        }
        /// <summary>
        /// Moves the line first, then shifts each resizing panel by the gap between the line and
        /// that panel's edge. The gap is read from the layout's Margin, Width and Height, so it
        /// depends on those reflecting the previous update.
        /// </summary>
        private void MoveResizingControls(System.Windows.Point curMousePosition)
        {
            resizingLine.Move(curMousePosition);

            foreach (var holder in resizingControls)
            {
                RecalculateControlMargin(holder, GetMovementDelta(holder, resizingLine));
            }
        }
        /// <summary>
        /// Converts the pixel delta to percent with kW or kH and applies it to the margin side
        /// matching the edge. Left and Top grow with a positive delta, Right and Bottom shrink: a
        /// right edge dragged 20 px right in a 400 px window lowers margin.Right by 5.
        /// </summary>
        private void RecalculateControlMargin(ControlHolder holder, double value)
        {
            var layout = holder.Layout;
            // Layouts without a relative margin are left unchanged.
            if (layout == null || layout.MarginRelative == null) { return; }
            var margin = layout.MarginRelative;

            switch (holder.Side)
            {
                case ResizingSide.Left:
                    margin.Left += value * kW;
                    break;
                case ResizingSide.Top:
                    margin.Top += value * kH;
                    break;
                case ResizingSide.Right:
                    margin.Right -= value * kW;
                    break;
                case ResizingSide.Bottom:
                    margin.Bottom -= value * kH;
                    break;
            }

            // Hands the adjusted margin back to the layout together with this window and the
            // inset.
            layout.SetRelativeMarginType(margin, this, bindPanelClientRectangle);
        }
        /// <summary>
        /// Runs on each press. It finds the held panel and edge and places the line on that edge,
        /// then gathers the panels to resize and narrows the travel range. It starts a drag with
        /// mouse capture only if some panel ended up resizable.
        /// </summary>
        private void CalculateResizingControlsAndLine(System.Windows.Point origMouseDownPoint)
        {
            var withKeyModifier = WithKeyModifier;

            // Without a presentation source the screen-point conversions cannot run, so no drag
            // starts.
            if (PresentationSource.FromVisual(mainGrid) == null) { return; }
            mainGridRect = GetAbsolutePlacement(this, scaleMatrix, mainGrid);

            ControlHolder HoldedControlBlock = null;
            bool foundResizableBorder = false;
            // Each press refreshes every panel's Rect and Side and clears Resizable. Without Ctrl
            // the last matching panel becomes the held one. With Ctrl, the first matching panel
            // that contains the press is marked Resizable and stops further matching.
            foreach (var block in controlHolders)
            {
                block.Rect = GetAbsolutePlacement(this, scaleMatrix, block.Layout);
                var or = GetEdgeOrientation(mainGridRect, block.Rect, origMouseDownPoint);
                block.Side = or;
                block.Resizable = false;
                if (or != ResizingSide.None && !foundResizableBorder)
                {
                    // For a vertical edge the press must fall within the panel's vertical extent,
                    // and for a horizontal edge within its horizontal extent.
                    if ((IsVerticalSide(or) && origMouseDownPoint.Y >= block.Rect.Top && origMouseDownPoint.Y <= block.Rect.Bottom) ||
                        IsHorizontalSide(or) && origMouseDownPoint.X >= block.Rect.Left && origMouseDownPoint.X <= block.Rect.Right)
                    {
                        HoldedControlBlock = block;
                        HoldedControlBlock.Side = or;

                        if (withKeyModifier && block.Rect.Contains(origMouseDownPoint))
                        {
                            HoldedControlBlock = block;
                            HoldedControlBlock.Side = or;

                            foundResizableBorder = true;
                            block.Resizable = true;
                        }
                    }
                }
            }

            // No panel edge under the press, so there is no drag.
            if (HoldedControlBlock == null) return;

            // The line starts on the held panel's full edge, and its range starts as the inset
            // client area: 3 to width minus 3 for a vertical line, 23 to height minus 3 for a
            // horizontal one.
            var line = GetRectLine(HoldedControlBlock);
            var curBindPanelClientRecX = IsVerticalSide(HoldedControlBlock.Side) ? bindPanelClientRectangle.Left : bindPanelClientRectangle.Top;
            var curBindPanelClientRecY = IsVerticalSide(HoldedControlBlock.Side) ? mainGridRect.Width - bindPanelClientRectangle.Right : mainGridRect.Height - bindPanelClientRectangle.Bottom;
            resizingLine.Set(line, HoldedControlBlock.Side, curBindPanelClientRecX, curBindPanelClientRecY);

            // get control holder with the same orientation side
            // it means that it is holder with oposite border
            var controlHoldersWithSameSide = controlHolders.Where(b => SameOrientedSides(b.Side, resizingLine.Orientation));
            // Panels whose own detected edge is parallel to the line stretch it and tighten its
            // range, and without Ctrl they become resizable.
            CalcResizingParameters(controlHoldersWithSameSide, withKeyModifier);

            // Panels that are not resized but overlap the line's span then cap the range at their
            // nearest edge, so the line stops at them.
            var controlHoldersWithOverlapedBorders = controlHolders.Where(h => (!h.Resizable && EdgeIsOverlapedResizingLine(resizingLine, h.Rect)));
            AdjustResizingRangeByNearestTarget(controlHoldersWithOverlapedBorders, withKeyModifier);

            resizingControls = controlHolders.Where(h => h.Resizable);
            if (resizingControls.Any())
            {
                kW = 100.0 / ActualWidth;
                kH = 100.0 / ActualHeight;
                // Takes the cursor the hover handler stored on the line.
                Cursor = resizingLine.Cursor;
                mouseMode = Mode.Resize;
                // Capture keeps move and release events coming while the pointer leaves the
                // window.
                CaptureMouse();
            }
        }
        /// <summary>
        /// For each panel overlapping the line's span: without Ctrl, it stretches the line to cover
        /// the panel and marks it resizable. It then raises min so a panel left of or above the
        /// line keeps its minimum size, and lowers max likewise for a panel to the right or below.
        /// It recurses over the remaining panels so those reached only after stretching are
        /// included. Example: a panel from X 10 to 200, line at 200, MIN_WIDTH 20 lifts min from 3
        /// to 30.
        /// </summary>
        private void CalcResizingParameters(IEnumerable<ControlHolder> holders, bool keyModifier)
        {
            // Count and ElementAt re-evaluate the deferred sequence on every step, and each
            // recursive call walks the same set minus the current panel, so a panel can be visited
            // many times.
            for (int i = 0; i < holders.Count(); ++i)
            {
                var holder = holders.ElementAt(i);
                var rect = holder.Rect;
                if (EdgeIsOverlapedResizingLine(resizingLine, rect))
                {
                    if (IsVerticalSide(resizingLine.Orientation))
                    {
                        if (!keyModifier)
                        {
                            if (resizingLine.Y1 > rect.Top) { resizingLine.Y1 = rect.Top; }
                            if (resizingLine.Y2 < rect.Bottom) { resizingLine.Y2 = rect.Bottom; }
                            holder.Resizable = true;
                        }
                        // Applies only when the panel's right edge is at the line (within
                        // EDGE_OFFSET) and the new limit is tighter and positive.
                        var tempMin = rect.Left + MIN_WIDTH;

                        if (rect.Right <= resizingLine.X1 + EDGE_OFFSET &&
                            resizingLine.min < tempMin &&
                            tempMin > 0)
                        { resizingLine.min = tempMin; }
                        // Applies only when the panel's left edge is at or past the line, so the
                        // panel on that side keeps MIN_WIDTH.
                        tempMin = rect.Right - MIN_WIDTH;
                        if (rect.Left + EDGE_OFFSET >= resizingLine.X1 &&
                            resizingLine.max > (tempMin) &&
                            tempMin > 0)
                        { resizingLine.max = tempMin; }

                        var noThisHolder = holders.Where(r => r != holder);
                        CalcResizingParameters(noThisHolder, keyModifier);
                    }
                    else if (IsHorizontalSide(resizingLine.Orientation))
                    {
                        if (!keyModifier)
                        {
                            if (resizingLine.X1 > rect.Left) { resizingLine.X1 = rect.Left; }
                            if (resizingLine.X2 < rect.Right) { resizingLine.X2 = rect.Right; }
                            holder.Resizable = true;
                        }

                        // Same limits as the vertical case, measured on Y with MIN_HEIGHT.
                        var tempMin = rect.Top + MIN_HEIGHT;
                        if (rect.Bottom <= resizingLine.Y1 + EDGE_OFFSET &&
                            resizingLine.min < tempMin &&
                            tempMin > 0)
                        { resizingLine.min = tempMin; }
                        tempMin = rect.Bottom - MIN_HEIGHT;
                        if (rect.Top + EDGE_OFFSET >= resizingLine.Y1 &&
                            resizingLine.max > tempMin &&
                            tempMin > 0)
                        { resizingLine.max = tempMin; }

                        var noThisHolder = holders.Where(r => r != holder);
                        CalcResizingParameters(noThisHolder, keyModifier);
                    }
                }
            }
        }
        /// <summary>
        /// For a right edge, max drops first to the nearest Left and then to the nearest Right of
        /// other overlapping panels lying between the line and max; the Left, Top and Bottom cases
        /// mirror this with min or Y. Example: line at X 200, max 600, neighbor from 250 to 400
        /// gives max 250, and the Right pass then ignores 400 because it is beyond 250.
        /// </summary>
        private void AdjustResizingRangeByNearestTarget(IEnumerable<ControlHolder> targetBlocks, bool keyModifier)
        {
            // With no overlapping neighbors the range stays as computed.
            if (targetBlocks.Count() == 0) { return; }

            var or = resizingLine.Orientation;
            IEnumerable<ControlHolder> horizontalBlockSnapshot;
            if (IsVerticalSide(or))
            {
                if (or == ResizingSide.Right)
                {
                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Left >= resizingLine.X1 && b.Rect.Left <= resizingLine.max);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.max = horizontalBlockSnapshot.Min(b => b.Rect.Left); }

                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Right >= resizingLine.X1 && b.Rect.Right <= resizingLine.max);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.max = horizontalBlockSnapshot.Min(b => b.Rect.Right); }
                }
                if (or == ResizingSide.Left)
                {
                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Right <= resizingLine.X1 && b.Rect.Right >= resizingLine.min);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.min = horizontalBlockSnapshot.Max(b => b.Rect.Right); }

                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Left <= resizingLine.X1 && b.Rect.Left >= resizingLine.min);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.min = horizontalBlockSnapshot.Max(b => b.Rect.Left); }
                }
            }
            else if (IsHorizontalSide(or))
            {
                if (or == ResizingSide.Bottom)
                {
                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Top >= resizingLine.Y1 && b.Rect.Top <= resizingLine.max);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.max = horizontalBlockSnapshot.Min(b => b.Rect.Top); }

                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Bottom >= resizingLine.Y1 && b.Rect.Bottom <= resizingLine.max);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.max = horizontalBlockSnapshot.Min(b => b.Rect.Bottom); }
                }
                if (or == ResizingSide.Top)
                {
                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Bottom <= resizingLine.Y1 && b.Rect.Bottom >= resizingLine.min);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.min = horizontalBlockSnapshot.Max(b => b.Rect.Bottom); }

                    horizontalBlockSnapshot = targetBlocks.Where(b => b.Rect.Top <= resizingLine.Y1 && b.Rect.Top >= resizingLine.min);
                    if (horizontalBlockSnapshot.Any()) { resizingLine.min = horizontalBlockSnapshot.Max(b => b.Rect.Top); }
                }
            }
        }
        #endregion

        #region INPUT HANDLING
        /// <summary>
        /// Subscribed to MouseDown, so a press of any button runs the edge search, using the
        /// position relative to this window.
        /// </summary>
        private void Container_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var curPos = e.GetPosition(this);
            CalculateResizingControlsAndLine(curPos);
        }
        /// <summary>
        /// Outside a drag, moves are ignored.
        /// </summary>
        private void Container_MouseMove(object sender, MouseEventArgs e)
        {
            var newPoint = e.MouseDevice.GetPosition(this);

            if (mouseMode == Mode.Resize)
            {
                MoveResizingControls(newPoint);
            }
        }
        /// <summary>
        /// Passes the event to OnMouseUp first. It resets the mode, line and cursor and releases
        /// capture even when no drag was active.
        /// </summary>
        private void Container_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            OnMouseUp(e);
            mouseMode = Mode.None;
            resizingLine.Reset();
            Cursor = Cursors.Arrow;
            ReleaseMouseCapture();
        }
        /// <summary>
        /// When the pointer enters a hit rectangle's stroke, this picks a horizontal or vertical
        /// resize cursor from the edge it is near. It stores that cursor on the line, and a later
        /// press copies it to the window.
        /// </summary>
        private void Rect_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                var rect = sender as System.Windows.FrameworkElement;
                var newRect = GetAbsolutePlacement(this, scaleMatrix, rect);
                var or = GetEdgeOrientation(mainGridRect, newRect, Mouse.GetPosition(this));
                if (IsVerticalSide(or)) { rect.Cursor = Cursors.SizeWE; }
                else if (IsHorizontalSide(or)) { rect.Cursor = Cursors.SizeNS; }
                else { rect.Cursor = Cursor; }
                resizingLine.Cursor = rect.Cursor;
            }
        }
        #endregion

        #region OVERRIDE METHODS
        /// <summary>
        /// Returns None in the band near the container's border, whose width is EDGE_OFFSET plus
        /// the inset. Otherwise it tests Left, Right, Top, then Bottom and returns the first edge
        /// within EDGE_OFFSET, so near a corner a vertical edge wins. With EDGE_OFFSET 3 and
        /// rect.Left 100, X 102 gives Left.
        /// </summary>
        private ResizingSide GetEdgeOrientation(Rect container, Rect rect, System.Windows.Point mousePosition)
        {
            if (mousePosition.X < EDGE_OFFSET + bindPanelClientRectangle.Left ||
                mousePosition.Y < EDGE_OFFSET + bindPanelClientRectangle.Top ||

                mousePosition.X + EDGE_OFFSET + bindPanelClientRectangle.Bottom > container.Width ||
                mousePosition.Y + EDGE_OFFSET + bindPanelClientRectangle.Right > container.Height)
            { return ResizingSide.None; }
            if (Math.Abs(mousePosition.X - rect.Left) < EDGE_OFFSET) { return ResizingSide.Left; }
            if (Math.Abs(mousePosition.X - rect.Right) < EDGE_OFFSET) { return ResizingSide.Right; }
            if (Math.Abs(mousePosition.Y - rect.Top) < EDGE_OFFSET) { return ResizingSide.Top; }
            if (Math.Abs(mousePosition.Y - rect.Bottom) < EDGE_OFFSET) { return ResizingSide.Bottom; }
            return ResizingSide.None;
        }
        public override void Dispose()
        {
            MouseLeftButtonDown -= Container_MouseLeftButtonDown;
            MouseMove -= Container_MouseMove;
            MouseLeftButtonUp -= Container_MouseLeftButtonUp;

            base.Dispose();
        }
        #endregion

        #region Static methods
        /// <summary>
        /// Scans only the direct visual children of the grid; each child Grid contributes its first
        /// child implementing INativeControl, keyed to the WPFLayout in that grid's Tag. Grids
        /// without such a control are skipped, but a matching grid with no WPFLayout tag throws.
        /// </summary>
        private static Dictionary<INativeControl, WPFLayout> GetAllResizibleControls(Grid container)
        {
            var list = new Dictionary<INativeControl, WPFLayout>();
            int childrenCount = VisualTreeHelper.GetChildrenCount(container);
            for (int i = 0; i < childrenCount; ++i)
            {
                var visualChild = VisualTreeHelper.GetChild(container, i);

                if (visualChild is not Grid grid || grid.Children.Count <= 0) continue;


                var control = grid.Children.OfType<INativeControl>().FirstOrDefault();
                if (control == null) continue;

                var layout = grid.Tag as WPFLayout ?? throw new ArgumentNullException("WPFLayout is missing!");
                list[control] = layout;
            }
            return list;
        }
        /// <summary>
        /// Signed pixel distance from the panel's current edge to the line. For a right edge with
        /// margin.Left 50, Width 150 and the line at 220, the delta is 20; for None it is 0.
        /// </summary>
        private static double GetMovementDelta(ControlHolder holder, ResizingLine line)
        {
            double delta = 0.0;
            var margin = holder.Layout.Margin;
            switch (holder.Side)
            {
                case ResizingSide.Left:
                    delta = line.X1 - margin.Left;
                    break;
                case ResizingSide.Top:
                    delta = line.Y1 - margin.Top;
                    break;
                case ResizingSide.Right:
                    delta = line.X1 - (margin.Left + holder.Layout.Width);
                    break;
                case ResizingSide.Bottom:
                    delta = line.Y1 - (margin.Top + holder.Layout.Height);
                    break;
            }
            return delta;
        }
        private static Rect GetAbsolutePlacement(FrameworkElement host, Matrix matrix, WPFLayout layout)
        {
            return GetAbsolutePlacement(host, matrix, layout.FrameworkElement);
        }
        /// <summary>
        /// Takes the screen offset between the element's and the host's origins and divides it by
        /// the display scale to get device-independent units, then adds the element's actual size.
        /// At scale 1.25, a 125 px screen offset becomes 100.
        /// </summary>
        private static Rect GetAbsolutePlacement(FrameworkElement host, Matrix matrix, FrameworkElement element)
        {
            var absolutePoint = element.PointToScreen(new System.Windows.Point(0, 0));
            var placementOrigin = host.PointToScreen(new System.Windows.Point(0, 0));
            absolutePoint = new System.Windows.Point(absolutePoint.X - placementOrigin.X, absolutePoint.Y - placementOrigin.Y);
            return new Rect(absolutePoint.X / matrix.M11, absolutePoint.Y / matrix.M22, element.ActualWidth, element.ActualHeight);
        }
        /// <summary>
        /// True unless the line's whole span lies past one side of the rect. A vertical line from Y
        /// 0 to 100 overlaps a rect spanning 50 to 300 but not one spanning 120 to 300. A line with
        /// no orientation never overlaps.
        /// </summary>
        private static bool EdgeIsOverlapedResizingLine(ResizingLine mainLine, Rect rect)
        {
            if (IsVerticalSide(mainLine.Orientation))
            {
                return (!(mainLine.Y1 > rect.Top && mainLine.Y1 > rect.Bottom) && !(mainLine.Y2 < rect.Top && mainLine.Y2 < rect.Bottom));
            }
            else if (IsHorizontalSide(mainLine.Orientation))
            {
                return (!(mainLine.X1 > rect.Left && mainLine.X1 > rect.Right) && !(mainLine.X2 < rect.Left && mainLine.X2 < rect.Right));
            }
            return false;
        }
        /// <summary>
        /// None matches no side, so panels with no detected edge never count as parallel.
        /// </summary>
        private static bool SameOrientedSides(ResizingSide or1, ResizingSide or2)
        {
            return (IsVerticalSide(or1) && IsVerticalSide(or2)) || (IsHorizontalSide(or1) && IsHorizontalSide(or2));
        }
        /// <summary>
        /// Builds the panel's full edge for its Side; for None all coordinates stay 0.
        /// </summary>
        private static Line GetRectLine(ControlHolder h)
        {
            var line = new Line();
            var side = h.Side;
            switch (side)
            {
                case ResizingSide.Left:
                    line.X1 = line.X2 = h.Rect.Left;
                    line.Y1 = h.Rect.Top;
                    line.Y2 = h.Rect.Bottom;
                    break;
                case ResizingSide.Top:
                    line.Y1 = line.Y2 = h.Rect.Top;
                    line.X1 = h.Rect.Left;
                    line.X2 = h.Rect.Right;
                    break;
                case ResizingSide.Right:
                    line.X1 = line.X2 = h.Rect.Right;
                    line.Y1 = h.Rect.Top;
                    line.Y2 = h.Rect.Bottom;
                    break;
                case ResizingSide.Bottom:
                    line.Y1 = line.Y2 = h.Rect.Bottom;
                    line.X1 = h.Rect.Left;
                    line.X2 = h.Rect.Right;
                    break;
            }
            return line;
        }
        private static bool IsVerticalSide(ResizingSide or) => or == ResizingSide.Left || or == ResizingSide.Right;
        private static bool IsHorizontalSide(ResizingSide or) => or == ResizingSide.Top || or == ResizingSide.Bottom;

        #endregion
        /// <summary>
        /// Builds a new pen with the new accent color and the same thickness. Before attach there
        /// is no line, and the new pen shows at the next redraw.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            if (resizingLine is not null)
                resizingLine.Stroke = new Pen(new SolidColorBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor.ToWpfColor()), resizingLine.StrokeThickness);
        }
    }
}
