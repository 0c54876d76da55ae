/*
 * Lays out, paints and handles the mouse for a toolbar whose items are drawn into a buffered
 * background image that Render hands out. Every add, insert, remove, sort or clear of the master
 * item list rebuilds separate left-aligned and right-aligned lists. DrawBitmap places the right
 * group from the far edge inward first, and the room left over becomes the clipped area for the
 * left group. When AllowScrolling is on, the left group is measured for overflow and shifted by
 * the scroll offset, with arrow items drawn at the ends. Native mouse events go through HitTest to
 * drive hover and pressed states, tooltips, clicks and scrolling, and each visible change marks
 * the background dirty so it is repainted.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public partial class ToolBarRenderer : BackgroundRenderer
    {
        private readonly INativeWindow _native;
        private const int TOOLBAR_ARROW_ITEM_SIZE = 24;

        /// <summary>
        /// Master list in the order items were added, inserted or sorted; leftItems and rightItems
        /// are rebuilt from it and never edited directly.
        /// </summary>
        protected List<ToolBarRendererBaseItem> items = new List<ToolBarRendererBaseItem>();

        /// <summary>
        /// Left-aligned items in master-list order; replaced as a whole by
        /// UpdateLeftRightItemsCache.
        /// </summary>
        protected List<ToolBarRendererBaseItem> leftItems
        {
            get;
            set;
        } = new List<ToolBarRendererBaseItem>();
        /// <summary>
        /// Right-aligned items in reverse master-list order, because drawing starts at the far
        /// edge. Example: added R1, R2, R3 are stored as R3, R2, R1, so R3 ends up outermost and R1
        /// innermost.
        /// </summary>
        protected List<ToolBarRendererBaseItem> rightItems
        {
            get;
            set;
        } = new List<ToolBarRendererBaseItem>();

        /// <summary>
        /// Returns a fresh copy, so callers can enumerate it while the toolbar's own list changes,
        /// as ClearAll does.
        /// </summary>
        public List<ToolBarRendererBaseItem> Items
        {
            get
            {
                var res = new List<ToolBarRendererBaseItem>(items);
                return res;
            }
        }

        protected ToolBarRendererScrollArrowItem leftArrow;
        protected ToolBarRendererScrollArrowItem rightArrow;
        protected bool isMouseFocus;

        /// <summary>
        /// The back arrow shows only when scrolling is on, the left group overflows, it has already
        /// been scrolled forward, and the pointer is over the toolbar.
        /// </summary>
        public bool IsLeftArrowVisible
        {
            get => AllowScrolling && NotFitedPixels > 0 && CurrentScrolledValue > 0 && isMouseFocus;
        }
        /// <summary>
        /// The forward arrow stays until the offset reaches the full overflow amount.
        /// </summary>
        public bool IsRightArrowVisible
        {
            get => AllowScrolling && NotFitedPixels > 0 && CurrentScrolledValue != NotFitedPixels && isMouseFocus;
        }

        /// <summary>
        /// Size cached by OnResize; layout and arrow-click scrolling use these values rather than
        /// reading Bounds again.
        /// </summary>
        private int width;
        private int height;
        private int backWidth;
        private int backHeight;
        private NativeThickness padding = new NativeThickness();
        public NativeThickness Padding
        {
            get => padding;
            set => padding = value;
        }

        private ToolBarRendererPlacingType placingType;
        public ToolBarRendererPlacingType PlacingType
        {
            get => placingType;
            set => placingType = value;
        }

        [Bindable("visible")]
        public bool Visible
        {
            get
            {
                return NativeControl?.Visible ?? false;
            }
            set
            {
                if (NativeControl == null)
                    return;
                NativeControl.Visible = value;
            }
        }


        /// <summary>
        /// Item under the pointer. Its State is kept in step with lastMouseDownItem by both
        /// property setters.
        /// </summary>
        private ToolBarRendererBaseItem hoverItem;
        protected ToolBarRendererBaseItem HoverItem
        {
            get
            {
                return hoverItem;
            }
            // The item being left goes back to Pressed if it is still the mouse-down item,
            // otherwise to Regular. The new item becomes Hover unless it is the pressed one.
            // Example: press A (Clicked), drag onto B, and A becomes Pressed while B becomes
            // Hover. Drag back and B becomes Regular while A becomes Pressed.
            set
            {
                if (hoverItem != null)
                    hoverItem.State = (hoverItem == lastMouseDownItem) ? ToolBarRendererBaseItemState.Pressed : ToolBarRendererBaseItemState.Regular;
                hoverItem = value;
                if (hoverItem != null)
                    hoverItem.State = (hoverItem == lastMouseDownItem) ? ToolBarRendererBaseItemState.Pressed : ToolBarRendererBaseItemState.Hover;
            }
        }

        private ToolBarRendererBaseItem lastMouseDownItem;
        protected ToolBarRendererBaseItem LastMouseDownItem
        {
            get => lastMouseDownItem;
            // When cleared or replaced, the previous pressed item goes to Hover if the pointer is
            // still over it, otherwise Regular. The new one is marked Clicked.
            set
            {
                if (lastMouseDownItem != null)
                    lastMouseDownItem.State = (lastMouseDownItem == hoverItem) ? ToolBarRendererBaseItemState.Hover : ToolBarRendererBaseItemState.Regular;
                lastMouseDownItem = value;
                if (lastMouseDownItem != null)
                    lastMouseDownItem.State = ToolBarRendererBaseItemState.Clicked;
            }
        }

        /// <summary>
        /// Built from BackgroundColor in its setter; null when the color is Color.Empty, which
        /// makes DrawBackGround skip the fill.
        /// </summary>
        private SolidBrush brush;
        private Pen pen;
        private Color backgroundColor = Color.Empty;
        public Color BackgroundColor
        {
            get
            {
                return backgroundColor;
            }
            set
            {
                backgroundColor = value;

                if (backgroundColor.IsEmpty)
                {
                    brush = null;
                    pen = null;
                }
                else
                {
                    brush = new SolidBrush(backgroundColor);
                    pen = new Pen(backgroundColor);
                }
            }
        }

        /// <summary>
        /// The arrow items must exist before OnThemeChanged runs, because it sets their colors and
        /// theme. The background starts dirty so the first frame gets painted.
        /// </summary>
        public ToolBarRenderer(INativeWindow window) : base(window, BufferedGraphicRequiredThreadType.LowPriority)
        {
            AddMouseEvents(NativeControl);
            bg.IsDirty = true;

            leftArrow = new ToolBarRendererScrollArrowItem();
            leftArrow.OnMouseClick += new Action<ToolBarRendererBaseItem>(LeftArrowOnClick);
            rightArrow = new ToolBarRendererScrollArrowItem();
            rightArrow.OnMouseClick += new Action<ToolBarRendererBaseItem>(RightArrowOnClick);

            OnThemeChanged();
        }

        /// <summary>
        /// Empty hook for derived toolbars to fill in.
        /// </summary>
        public virtual void Initialize()
        {
        }

        private void AddMouseEvents(IRenderingNativeControl a)
        {
            a.MouseDownNative += new Action<NativeMouseEventArgs>(ProcessMouseDown);
            a.MouseMoveNative += new Action<NativeMouseEventArgs>(ProcessMouseMove);
            a.MouseUpNative += new Action<NativeMouseEventArgs>(ProcessMouseUp);
            a.MouseWheelNative += new Action<NativeMouseEventArgs>(ProcessMouseWheel);
            a.MouseEnterNative += new Action<NativeMouseEventArgs>(ProcessMouseEnter);
            a.MouseLeaveNative += new Action<NativeMouseEventArgs>(ProcessMouseLeave);
        }

        /// <summary>
        /// Fills the whole client area when a brush exists; with an empty background color nothing
        /// is painted.
        /// </summary>
        protected virtual void DrawBackGround(Graphics gr, Rectangle clientRectangle)
        {
            if (brush != null)
                gr.FillRectangle(brush, clientRectangle);
        }

        protected override void DrawBitmap(Graphics gr)
        {
            // Uses the size cached by OnResize, so it is 0×0 until the first resize with a
            // non-zero size.
            var clientRectangle = new Rectangle(0, 0, width, height);
            try
            {
                DrawBackGround(gr, clientRectangle);

                // Any placing type other than Horizontal is laid out as a vertical stack.
                if (PlacingType == ToolBarRendererPlacingType.Horizontal)
                {
                    // The right group starts at the inner right edge and grows leftward, so rowX
                    // is always the right edge of the next item.
                    int x = width - (int)Padding.Right;
                    int y = (int)Padding.Top;

                    var rowX = x;
                    var rowY = y;
                    var rowIndex = 0;
                    bool prevInstanceOfSeparator = false;
                    bool leftWasFounded = false;
                    bool prevItemVisible = true;

                    // Separators are skipped when they would directly follow another separator or
                    // a hidden item. This keeps runs of separators from stacking up around hidden
                    // items.
                    for (int i = 0; i < rightItems.Count; i++)
                    {
                        var item = rightItems[i];

                        if (!item.Visible)
                        {
                            prevItemVisible = false;
                            continue;
                        }

                        if (item is ToolBarRendererSeparatorItem)
                        {
                            if (prevInstanceOfSeparator || !prevItemVisible)
                                continue;
                            prevInstanceOfSeparator = true;
                        }
                        else
                        {
                            prevInstanceOfSeparator = false;
                            prevItemVisible = true;
                        }

                        // When the row index grows, the cursor goes back to the right edge. rowY
                        // is offset by the item's height, and the horizontal limit is taken from
                        // whichever row was placed last.
                        if (item.RowIndex > rowIndex)
                        {
                            rowX = x;
                            rowY += item.ClientRectangle.Height + item.Padding;
                            rowIndex = item.RowIndex;
                        }
                        // The rectangle is computed with rowX as its left edge, then shifted left
                        // by its own width so that rowX becomes its right edge.
                        item.CalcClientRectangle(rowX, rowY, gr);
                        item.ClientRectangle.X -= item.ClientRectangle.Width;
                        item.Draw(gr);
                        rowX -= item.ClientRectangle.Width + item.Padding;
                    }

                    // Left edge of the innermost right item; the left group must stay left of
                    // this.
                    var currentHorisontalLimit = rowX;

                    x = (int)Padding.Left;
                    y = (int)Padding.Top;
                    rowX = x;
                    rowY = y;
                    rowIndex = 0;
                    // Saved so the clip set for the left group can be restored in the finally
                    // block, even when drawing throws.
                    var clipSave = gr.ClipBounds;
                    prevInstanceOfSeparator = false;
                    leftWasFounded = false;
                    prevItemVisible = true;

                    // When the right group fills the whole width, the left group is not drawn or
                    // measured at all, and NotFitedPixels keeps its previous value.
                    if (rowX < currentHorisontalLimit)
                    {

                        // Clips the left group to the space between the left padding and the right
                        // group, across the full height.
                        var clipRect = new Rectangle(rowX, 0, currentHorisontalLimit - rowX, clientRectangle.Height);
                        gr.SetClip(clipRect);
                        try
                        {
                            if (AllowScrolling)
                            {
                                // Measurement pass: computes every left item's rectangle without
                                // the scroll offset to find the rightmost edge of the group,
                                // without drawing.
                                var allItemsRight = rowX;
                                var allItemsTop = rowY;
                                var allRowX = rowX;
                                for (int i = 0; i < leftItems.Count; i++)
                                {
                                    var item = leftItems[i];
                                    if (!item.Visible)
                                    {
                                        prevItemVisible = false;
                                        continue;
                                    }

                                    if (item is ToolBarRendererSeparatorItem)
                                    {
                                        if (prevInstanceOfSeparator || leftWasFounded || !prevItemVisible)
                                            continue;
                                        prevInstanceOfSeparator = true;
                                    }
                                    else
                                    {
                                        prevInstanceOfSeparator = false;
                                        prevItemVisible = true;
                                        // The next visible non-separator decides whether this item
                                        // ends its row. If it does, leftWasFounded makes the row's
                                        // trailing separators get skipped.
                                        var next = leftItems.Skip(i + 1).FirstOrDefault(a => !(a is ToolBarRendererSeparatorItem) && a.Visible);
                                        leftWasFounded = next == null || next.RowIndex > item.RowIndex;
                                    }

                                    if (item.RowIndex > rowIndex)
                                    {
                                        allRowX = rowX;
                                        allItemsTop += item.ClientRectangle.Height + item.Padding;
                                        rowIndex = item.RowIndex;
                                    }

                                    // Rectangles from this pass are overwritten by the drawing
                                    // pass below. The row-wrap step above reads the item's height
                                    // as left from its last layout.
                                    item.CalcClientRectangle(allRowX, allItemsTop, gr);

                                    allRowX += item.ClientRectangle.Width + item.Padding;
                                    if (allRowX > allItemsRight)
                                    {
                                        allItemsRight = allRowX;
                                    }
                                }

                                // Overflow is measured against the lower of the right padding
                                // edge and the left edge of the right group. Example: items
                                // reaching x=900 with a limit of 796 give 104 hidden pixels.
                                var diff = (int)(allItemsRight - Math.Min(width - Padding.Right, currentHorisontalLimit));
                                if (diff > 0)
                                {
                                    NotFitedPixels = diff;
                                }
                                else
                                {
                                    NotFitedPixels = 0;
                                }

                                // Shifts the whole left group left by the scroll offset. Example:
                                // an offset of 104 with the padding at 4 starts the first item at
                                // x=-100, under the clip.
                                rowX -= CurrentScrolledValue;
                            }

                            // Start x after scrolling, reused so every wrapped row begins at the
                            // same scrolled position.
                            var stableRowX = rowX;
                            // calc rectangles and draw
                            prevInstanceOfSeparator = false;
                            // leftWasFounded is not reset here, so the measurement pass's last
                            // value carries into the first drawing-pass item.
                            rowIndex = 0;
                            prevItemVisible = true;
                            for (int i = 0; i < leftItems.Count; i++)
                            {
                                var item = leftItems[i];
                                if (!item.Visible)
                                {
                                    prevItemVisible = false;
                                    continue;
                                }

                                if (item is ToolBarRendererSeparatorItem)
                                {
                                    if (prevInstanceOfSeparator || leftWasFounded || !prevItemVisible)
                                        continue;
                                    prevInstanceOfSeparator = true;
                                }
                                else
                                {
                                    prevInstanceOfSeparator = false;
                                    prevItemVisible = true;
                                    var next = leftItems.Skip(i + 1).FirstOrDefault(a => !(a is ToolBarRendererSeparatorItem) && a.Visible);
                                    leftWasFounded = next == null || next.RowIndex > item.RowIndex;
                                }

                                if (item.RowIndex > rowIndex)
                                {
                                    rowX = stableRowX;
                                    rowY += item.ClientRectangle.Height + item.Padding;
                                    rowIndex = item.RowIndex;
                                }
                                item.CalcClientRectangle(rowX, rowY, gr);
                                item.Draw(gr);

                                rowX += item.ClientRectangle.Width + item.Padding;
                            }

                            // Arrows are drawn after the items and inside the same clip, so they
                            // cover the items at both ends of the visible strip.
                            if (IsLeftArrowVisible)
                            {
                                leftArrow.CalcClientRectangle(clipRect.X, y, gr);
                                leftArrow.ArrowGlyph = Glyph.TriangleLeft;
                                leftArrow.Draw(gr);
                            }

                            if (IsRightArrowVisible)
                            {
                                // Placed flush with the clip's right edge using the arrow's width
                                // from before this call. Its height comes from OnResize.
                                rightArrow.CalcClientRectangle(clipRect.Right - rightArrow.ClientRectangle.Width, y, gr);
                                rightArrow.ArrowGlyph = Glyph.TriangleRight;
                                rightArrow.Draw(gr);
                            }
                        }
                        catch
                        {
                        }
                        finally
                        {
                            gr.SetClip(clipSave);
                        }
                    }
                }
                else
                {
                    // Vertical layout: the right group stacks upward from the inner bottom edge,
                    // and y is the bottom edge of the next item.
                    int x = (int)Padding.Left;
                    int y = height - (int)Padding.Bottom;

                    var prevInstanceOfSeparator = false;
                    var prevItemVisible = true;

                    for (int i = 0; i < rightItems.Count; i++)
                    {
                        var item = rightItems[i];

                        if (!item.Visible)
                        {
                            prevItemVisible = false;
                            continue;
                        }

                        if (item is ToolBarRendererSeparatorItem)
                        {
                            if (prevInstanceOfSeparator || !prevItemVisible)
                                continue;
                            prevInstanceOfSeparator = true;
                        }
                        else
                        {
                            prevInstanceOfSeparator = false;
                            prevItemVisible = true;
                        }

                        item.CalcClientRectangle(x, y, gr);
                        // Rectangle is computed with y as its top, then moved up by its height so
                        // that y becomes its bottom edge.
                        item.ClientRectangle.Y -= item.ClientRectangle.Height;
                        item.Draw(gr);
                        y -= item.ClientRectangle.Height + item.Padding;
                    }

                    // Top edge of the highest bottom item; the left group must stay above this.
                    var currentVerticalLimit = y;

                    y = (int)Padding.Top;
                    x = (int)Padding.Left;
                    var clipSave = gr.ClipBounds;
                    prevInstanceOfSeparator = false;
                    prevItemVisible = true;

                    // When the bottom group fills the height, the top group is not drawn or
                    // measured.
                    if (y < currentVerticalLimit)
                    {

                        // Clip spans the full width from the top down to the bottom group. Its top
                        // is at 0, not at the top padding.
                        var clipRect = new Rectangle(0, 0, clientRectangle.Width, currentVerticalLimit - y);
                        gr.SetClip(clipRect);
                        try
                        {
                            if (AllowScrolling)
                            {
                                // Measures the total height of the top group without the scroll
                                // offset; vertical mode has no rows, so only a running top is
                                // kept.
                                var allItemsTop = y;

                                for (int i = 0; i < leftItems.Count; i++)
                                {
                                    var item = leftItems[i];

                                    if (!item.Visible)
                                    {
                                        prevItemVisible = false;
                                        continue;
                                    }

                                    if (item is ToolBarRendererSeparatorItem)
                                    {
                                        if (prevInstanceOfSeparator || !prevItemVisible)
                                            continue;
                                        prevInstanceOfSeparator = true;
                                    }
                                    else
                                    {
                                        prevInstanceOfSeparator = false;
                                        prevItemVisible = true;
                                    }

                                    item.CalcClientRectangle(x, allItemsTop, gr);
                                    allItemsTop += item.ClientRectangle.Height + item.Padding;
                                }

                                // Overflow is the group's bottom minus the lower of the inner
                                // bottom edge and the bottom group's top. Example: a stack ending
                                // at 620 with a limit of 500 gives 120.
                                var diff = (int)(allItemsTop - Math.Min(height - Padding.Bottom, currentVerticalLimit));
                                if (diff > 0)
                                {
                                    NotFitedPixels = diff;
                                }
                                else
                                {
                                    NotFitedPixels = 0;
                                }

                                // Moves the whole top group up by the scroll offset before
                                // drawing.
                                y -= CurrentScrolledValue;
                            }

                            prevInstanceOfSeparator = false;
                            prevItemVisible = true;
                            for (int i = 0; i < leftItems.Count; i++)
                            {
                                var item = leftItems[i];

                                if (!item.Visible)
                                {
                                    prevItemVisible = false;
                                    continue;
                                }

                                if (item is ToolBarRendererSeparatorItem)
                                {
                                    if (prevInstanceOfSeparator || !prevItemVisible)
                                        continue;
                                    prevInstanceOfSeparator = true;
                                }
                                else
                                {
                                    prevInstanceOfSeparator = false;
                                    prevItemVisible = true;
                                }

                                item.CalcClientRectangle(x, y, gr);

                                item.Draw(gr);

                                y += item.ClientRectangle.Height + item.Padding;
                            }



                            // Back and forward arrows sit at the clip's top and bottom and use up
                            // and down glyphs in this orientation.
                            if (IsLeftArrowVisible)
                            {
                                leftArrow.CalcClientRectangle(x, clipRect.Y, gr);
                                leftArrow.ArrowGlyph = Glyph.TriangleTop;
                                leftArrow.Draw(gr);
                            }

                            if (IsRightArrowVisible)
                            {
                                // Placed flush with the clip's bottom using the arrow's height
                                // from before this call. Its width comes from OnResize.
                                rightArrow.CalcClientRectangle(x, clipRect.Bottom - rightArrow.ClientRectangle.Height, gr);
                                rightArrow.ArrowGlyph = Glyph.TriangleBottom;
                                rightArrow.Draw(gr);
                            }

                        }
                        catch
                        {
                        }
                        finally
                        {
                            gr.SetClip(clipSave);
                        }
                    }
                }
            }
            catch
            {
                // Any failure outside the inner clipped sections repaints the background over
                // whatever was partly drawn this frame.
                DrawBackGround(gr, clientRectangle);
            }
        }

        /// <summary>
        /// Zero-sized bounds are ignored, so the cached size keeps its last non-empty value and the
        /// buffer is not resized to nothing.
        /// </summary>
        public override void OnResize()
        {
            base.OnResize();
            var rect = Bounds;
            if (rect.Width == 0 || rect.Height == 0)
                return;

            width = rect.Width;
            height = rect.Height;
            // The arrows fill the toolbar's cross-axis inside the padding. Example: height 32 with
            // top and bottom padding 4 gives 24-pixel-tall arrows.
            if (PlacingType == ToolBarRendererPlacingType.Horizontal)
            {
                var s = height - (int)(Padding.Top + Padding.Bottom);
                leftArrow.ClientRectangle.Height = s;
                rightArrow.ClientRectangle.Height = s;
            }
            else if (PlacingType == ToolBarRendererPlacingType.Vertical)
            {
                var s = width - (int)(Padding.Left + Padding.Right);
                leftArrow.ClientRectangle.Width = s;
                rightArrow.ClientRectangle.Width = s;
            }
            try
            {
                backWidth = rect.Width;
                backHeight = rect.Height;
                if (backWidth > 0 && backHeight > 0)
                {
                    bg.Resize(backWidth, backHeight);
                    bg.IsDirty = true;
                }

            }
            catch
            {

            }
        }

        /// <summary>
        /// Returns the buffer's current image handle as is; painting happens separately through
        /// DrawBitmap when the buffer is dirty.
        /// </summary>
        public override nint Render()
        {
            return bg.CurrentImage;
        }

        /// <summary>
        /// Disposes every item in the master list, then the base renderer, then detaches and
        /// disposes the two arrow items.
        /// </summary>
        public override void Dispose()
        {
            foreach (var i in items)
            {
                i.Dispose();
            }
            base.Dispose();

            if (leftArrow != null)
            {
                leftArrow.OnMouseClick -= new Action<ToolBarRendererBaseItem>(LeftArrowOnClick);
                leftArrow?.Dispose();
            }
            if (rightArrow != null)
            {
                rightArrow.OnMouseClick -= new Action<ToolBarRendererBaseItem>(RightArrowOnClick);
                rightArrow?.Dispose();
            }
        }

        /// <summary>
        /// Arrows are checked first because they are drawn on top of the left group. Then the right
        /// group, then the left. Only visible items are tested, the first match wins, and null
        /// means empty space.
        /// </summary>
        public virtual ToolBarRendererBaseItem HitTest(int x, int y)
        {
            if (IsLeftArrowVisible && leftArrow.HitTest(x, y))
                return leftArrow;
            if (IsRightArrowVisible && rightArrow.HitTest(x, y))
                return rightArrow;

            for (int i = 0; i < rightItems.Count; i++)
            {
                var a = rightItems[i];
                if (a.Visible && a.HitTest(x, y))
                    return a;
            }
            for (int i = 0; i < leftItems.Count; i++)
            {
                var a = leftItems[i];
                if (a.Visible && a.HitTest(x, y))
                    return a;
            }
            return null;
        }

        public void BGisDirty()
        {
            bg.IsDirty = true;
        }

        /// <summary>
        /// A null item is ignored. The item is linked back to this toolbar, and the cache is
        /// rebuilt so the next frame and hit test see it.
        /// </summary>
        public void AddItem(ToolBarRendererBaseItem item)
        {
            if (item == null)
                return;
            SetParentToolbar(item);
            items.Add(item);
            UpdateLeftRightItemsCache();
        }

        /// <summary>
        /// The item's parent link is cleared even if the item was not in the list.
        /// </summary>
        public void RemoveItem(ToolBarRendererBaseItem item)
        {
            if (item == null)
                return;
            ClearParentToolbar(item);
            items.Remove(item);
            UpdateLeftRightItemsCache();
        }

        /// <summary>
        /// The index goes straight to List.Insert, so an index outside 0..Count throws
        /// ArgumentOutOfRangeException after the parent link is already set.
        /// </summary>
        public void InsertItem(ToolBarRendererBaseItem item, int index)
        {
            if (item == null)
                return;
            SetParentToolbar(item);
            items.Insert(index, item);
            UpdateLeftRightItemsCache();
        }

        /// <summary>
        /// Reordering the master list changes drawing order in both groups once the cache is
        /// rebuilt.
        /// </summary>
        public void SortItems(Comparison<ToolBarRendererBaseItem> comparison)
        {
            items.Sort(comparison);
            UpdateLeftRightItemsCache();
        }

        /// <summary>
        /// Iterates the copy returned by Items, so every item loses its parent link before the list
        /// is emptied.
        /// </summary>
        public void ClearAll()
        {
            foreach (var i in Items)
            {
                ClearParentToolbar(i);
            }
            items.Clear();
            UpdateLeftRightItemsCache();
        }

        Point PointToScreen(Point p) => this.PointToScreen(p.X, p.Y);

        /// <summary>
        /// Notifies and clears the hover item, which resets its visual state. It repaints only if
        /// something was hovered, then clears the tooltip and drops focus so the scroll arrows
        /// count as hidden.
        /// </summary>
        protected virtual void ProcessMouseLeave(NativeMouseEventArgs obj)
        {
            if (HoverItem != null)
            {
                HoverItem.ProcessMouseLeave(obj);
                HoverItem = null;
                BGisDirty();
            }
            NativeControl.ToolTip = string.Empty;
            isMouseFocus = false;
        }

        protected virtual void ProcessMouseEnter(NativeMouseEventArgs obj)
        {
            isMouseFocus = true;
        }

        /// <summary>
        /// Hover, repaint and tooltip change only when the hit item changes. The old item gets a
        /// leave call before the swap, and the current item gets every move.
        /// </summary>
        protected virtual void ProcessMouseMove(NativeMouseEventArgs e)
        {
            ToolBarRendererBaseItem b = HitTest(e.Location.X, e.Location.Y);
            if (b != HoverItem)
            {
                HoverItem?.ProcessMouseLeave(e);
                HoverItem = b;
                bg.IsDirty = true;
                NativeControl.ToolTip = HoverItem?.Tooltip;
            }
            if (HoverItem != null)
                HoverItem.ProcessMouseMove(e);
        }

        /// <summary>
        /// A right-click always opens the toolbar's context menu, built from ContextMenuItems,
        /// without hit-testing items.
        /// </summary>
        protected virtual void ProcessMouseDown(NativeMouseEventArgs e)
        {
            if (e.Button == NativeMouseButtons.Right)
            {
                CallContextMenuReady(new NativeContextMenu(new NativeMenuItem[0]) { Items = ContextMenuItems.ToList() });
                return;
            }

            var item = HitTest(e.X, e.Y);
            if (item != null)
            {
                // For items with SkipMouseDoubleClick, the second press of a double click is
                // dropped entirely, so it neither presses nor captures.
                if (item.SkipMouseDoubleClick && e.Clicks == 2)
                    return;
                // Capturing the mouse makes the matching mouse-up arrive here even if it is
                // released outside the control.
                NativeControl.CaptureMouse();

                // The item handles the press before it becomes LastMouseDownItem and is marked
                // Clicked.
                item.ProcessMouseDown(e);
                LastMouseDownItem = item;
                BGisDirty();
            }
        }


        /// <summary>
        /// A click fires only when the release lands on the same item that was pressed. The pressed
        /// state is always cleared and the capture released, even when nothing was hit.
        /// </summary>
        protected virtual void ProcessMouseUp(NativeMouseEventArgs e)
        {
            var item = HitTest(e.X, e.Y);
            if (item != null && LastMouseDownItem == item)
            {
                item.ProcessMouseClick(e);
            }
            LastMouseDownItem = null;
            BGisDirty();

            NativeControl.ReleaseMouseCapture();
        }

        private void SetParentToolbar(ToolBarRendererBaseItem a)
        {
            a.parentToolbar = this;
        }

        private void ClearParentToolbar(ToolBarRendererBaseItem a)
        {
            a.parentToolbar = null;
        }

        /// <summary>
        /// Items whose alignment is neither Left nor Right land in neither list, so they are never
        /// drawn or hit-tested.
        /// </summary>
        protected void UpdateLeftRightItemsCache()
        {
            var newLeftItems = new List<ToolBarRendererBaseItem>();
            var newRightItems = new List<ToolBarRendererBaseItem>();

            for (int i = 0; i < items.Count; i++)
            {
                var item = items[i];
                if (item.HorizontalAligment == ToolBarRendererBaseItemHorizontalAligment.Left)
                {
                    newLeftItems.Add(item);
                }
                else if (item.HorizontalAligment == ToolBarRendererBaseItemHorizontalAligment.Right)
                {
                    newRightItems.Add(item);
                }
            }

            newRightItems.Reverse();

            // New lists are assigned rather than the old ones being edited, so a list already
            // captured by a running draw loop is not changed under it.
            leftItems = newLeftItems;
            rightItems = newRightItems;
        }

        private bool allowScrolling;
        public bool AllowScrolling
        {
            get => allowScrolling;
            set => allowScrolling = value;
        }

        /// <summary>
        /// When the overflow shrinks, the scroll offset is pulled down to match. Example: scrolled
        /// 150 and overflow now 104 gives an offset of 104.
        /// </summary>
        private int notFitedPixels;
        private int NotFitedPixels
        {
            get => notFitedPixels;
            set
            {
                notFitedPixels = value;
                if (CurrentScrolledValue > NotFitedPixels)
                    CurrentScrolledValue = notFitedPixels;
            }
        }

        /// <summary>
        /// Offset is clamped to 0..NotFitedPixels, so wheel or arrow steps can never scroll past
        /// either end.
        /// </summary>
        private int CurrentScrolledValue
        {
            set
            {
                if (value < 0)
                    value = 0;
                else if (value > NotFitedPixels)
                    value = NotFitedPixels;
                _currentScrolledValue = value;
            }
            get => _currentScrolledValue;
        }

        private int currentScrolledValue;
        private int _currentScrolledValue
        {
            get { return currentScrolledValue; }
            set { currentScrolledValue = value; }
        }

        /// <summary>
        /// A wheel delta of 120 scrolls by 24 pixels. A positive delta reduces the offset, moving
        /// back toward the start.
        /// </summary>
        protected virtual void ProcessMouseWheel(NativeMouseEventArgs e)
        {
            ScrollOnWheel(e.Delta / 5);
        }

        /// <summary>
        /// Scrolls back by half the toolbar length. Example: width 800 moves the offset 400 pixels
        /// toward the start, clamped at 0.
        /// </summary>
        private void LeftArrowOnClick(ToolBarRendererBaseItem sender)
        {
            ScrollOnClick(1);
        }

        /// <summary>
        /// Scrolls forward by half the toolbar length, clamped at the overflow amount.
        /// </summary>
        private void RightArrowOnClick(ToolBarRendererBaseItem sender)
        {
            ScrollOnClick(-1);
        }

        /// <summary>
        /// Does nothing when scrolling is off or nothing overflows. Otherwise the delta is
        /// subtracted, so a positive delta moves back.
        /// </summary>
        private void ScrollOnWheel(int delta)
        {
            if (!AllowScrolling || NotFitedPixels <= 0)
                return;
            CurrentScrolledValue -= delta;
            BGisDirty();
        }

        /// <summary>
        /// Step size uses the cached width in horizontal mode and the cached height otherwise,
        /// halved by integer division.
        /// </summary>
        private void ScrollOnClick(int dir)
        {
            var size = PlacingType == ToolBarRendererPlacingType.Horizontal ? width : height;
            var s = size / 2;
            ScrollOnWheel(s * dir);
        }

        /// <summary>
        /// Passes the theme change to every item and both arrows, then takes the background from
        /// the selected theme. That rebuilds the brush and pen, and the arrows get the same
        /// background before the repaint is requested.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            for (int i = 0; i < items.Count; i++)
                items[i].OnThemeChanged();

            leftArrow.OnThemeChanged();
            rightArrow.OnThemeChanged();

            BackgroundColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;

            leftArrow.BackGroundColor = BackgroundColor;
            rightArrow.BackGroundColor = BackgroundColor;

            BGisDirty();
        }
    }
}
