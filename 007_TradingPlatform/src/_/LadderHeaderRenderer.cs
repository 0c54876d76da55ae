/*
 * Paints the header strip of a ladder column view and turns mouse gestures on it into column
 * layout changes. Draw paints one cell per visible column in 낒날냤, with an optional blinking
 * loading dot and grid lines, and while a drag is in progress it also paints a floating copy of
 * the dragged column and an insertion marker. Pressing on a column's resize border starts a
 * resize, and a double-click there resets the width. A mostly horizontal movement past a threshold
 * starts a drag instead. ProcessMouseUp ends either gesture, and after a drag it reorders the
 * list, renumbers ColumnInternalOrdering and invokes the Click handlers. The mouse handlers share
 * the fields isResizing, isDragging, activeColumn, hoverColumn, mouseLocation and dragOffset with
 * Draw, and TickAsync flips blinkState for the loading dot.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;


// ReSharper disable once CheckNamespace
namespace 냣
{
    class LadderHeaderRenderer : ScalperRendererBase
    {
        /// <summary>
        /// Columns in display order; Draw, hit-testing and the context menu all walk this list
        /// front to back, and a finished drag rearranges it in place.
        /// </summary>
        public List<DOMColumns.DOMColumnBase> 낒날냤;
        /// <summary>
        /// GetMenuItems returns null unless this is set, so no header context menu appears.
        /// </summary>
        private bool allowSetColumnsVisibility;

        /// <summary>
        /// The loading dot alternates between these two brushes on each TickAsync; OnThemeChanged
        /// recreates both from the current theme.
        /// </summary>
        private SolidBrush loadingBrushOn;
        private SolidBrush loadingBrushOff;

        private ColorResource gridColor;

        /// <summary>
        /// Null means Draw falls back to the general main text font; OnThemeChanged resets it to
        /// null.
        /// </summary>
        private Font font;
        private bool blinkState;

        /// <summary>
        /// Centered, single-line format with ellipsis trimming, built in OnThemeChanged and used
        /// unless UseSettingsFromColumn is set.
        /// </summary>
        private StringFormat headerStringFormat;
        private bool isResizing;
        private bool isDragging;
        /// <summary>
        /// The column being resized or dragged; null when neither gesture is active or when a drag
        /// started over no column.
        /// </summary>
        private DOMColumns.DOMColumnBase activeColumn;

        /// <summary>
        /// Width and right edge captured at mouse-down; the new width is resizeStartWidth + (x -
        /// resizeStartRight), so with 80 and 200 a cursor at 230 asks for 110.
        /// </summary>
        private int resizeStartWidth;
        private int resizeStartRight;

        private readonly ScalperGeneralSettings scalperGeneralSettings;

        /// <summary>
        /// Column left edge minus press X, so the floating copy keeps the grab point: left 100
        /// pressed at 130 gives -30, and a cursor at 200 draws it at 170.
        /// </summary>
        private double dragOffset;
        private Point mouseLocation;
        /// <summary>
        /// Point.Empty marks "no press recorded"; mouse-up resets it so a later move without a new
        /// press cannot start a drag.
        /// </summary>
        private Point mouseDownLocation;
        private DOMColumns.DOMColumnBase hoverColumn;
        private Action click;
        private bool useSettingsFromColumn;

        /// <summary>
        /// Paints the header of columns whose UseHeaderLikeTotal is set instead of plain text.
        /// </summary>
        private 너.너냟 totalHeaderRenderer;

        public bool AllowSetColumnsVisibility
        {
            get => allowSetColumnsVisibility;
            set => allowSetColumnsVisibility = value;
        }

        ColorResource GridColor
        {
            get => gridColor;
            set => gridColor = value;
        }

        Font Font
        {
            get => font;
            set => font = value;
        }

        /// <summary>
        /// Add and remove use a compare-and-swap loop: if another thread replaced click between the
        /// read and the swap, the loop rereads and retries, so no handler change is lost.
        /// </summary>
        public event Action Click
        {
            add
            {
                Action previous;
                Action current = click;
                do
                {
                    previous = current;
                    Action combined = (Action)Delegate.Combine(previous, value);
                    current = System.Threading.Interlocked.CompareExchange(ref click, combined, previous);
                }
                while (current != previous);
            }
            remove
            {
                Action previous;
                Action current = click;
                do
                {
                    previous = current;
                    Action removed = (Action)Delegate.Remove(previous, value);
                    current = System.Threading.Interlocked.CompareExchange(ref click, removed, previous);
                }
                while (current != previous);
            }
        }

        /// <summary>
        /// True when the cursor is in the left half of hoverColumn: left 100, width 60 (right 160)
        /// and X 120 give 40 &gt; 30. hoverColumn must not be null.
        /// </summary>
        bool IsLeftInsert => hoverColumn.Rectangle.Right - mouseLocation.X > hoverColumn.Rectangle.Width / 2;

        /// <summary>
        /// When true, Draw takes each column's HeaderStringFormat and, if set, its HeaderFont
        /// instead of the shared ones.
        /// </summary>
        public bool UseSettingsFromColumn
        {
            get => useSettingsFromColumn;
            set => useSettingsFromColumn = value;
        }

        /// <summary>
        /// The getter appends Visible, Font, Colors and Grid color in one separator group; the last
        /// three are shown only while Visible is true through the relation.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;

                var relation = new SettingItemRelationVisibility(nameof(Visible), true);
                var separatorGroup = new SettingItemSeparatorGroup(string.Empty, 25);

                settings.Add(new SettingItemBoolean(nameof(Visible), Visible) { Text = loc._("Visible"), SortIndex = 10, SeparatorGroup = separatorGroup });
                settings.Add(new SettingItemFont(nameof(Font), Font) { Text = loc._("Font"), Relation = relation, SortIndex = 15, UseGeneral = true, SeparatorGroup = separatorGroup });
                settings.Add(new SettingItemPairColor(nameof(Color), new PairColor(ForeColor, BackColor, loc._("Foreground"), loc._("Background"))) { Text = loc._("Colors"), Relation = relation, SortIndex = 20, SeparatorGroup = separatorGroup });
                settings.Add(new SettingItemColor(nameof(GridColor), GridColor.Color) { Text = loc._("Grid color"), Relation = relation, SortIndex = 30, SeparatorGroup = separatorGroup });

                return settings;
            }
            set
            {
                // Each setting is applied only when present, so a partial list leaves the other
                // values unchanged.
                var itemVisible = value.GetItemByName(nameof(Visible));
                if (itemVisible != null)
                {
                    Visible = (bool)itemVisible.Value;
                }

                var itemColor = value.GetItemByName(nameof(Color)) as SettingItemPairColor;
                // The colors are taken only when the item holds a PairColor; Color1 becomes the
                // foreground and Color2 the background.
                if (itemColor != null && itemColor.Value is PairColor pairColor)
                {
                    ForeColor = pairColor.Color1;
                    BackColor = pairColor.Color2;
                }

                var itemGridColor = value.GetItemByName(nameof(GridColor));
                if (itemGridColor != null)
                {
                    GridColor.Color = (Color)itemGridColor.Value;
                }

                var itemFont = value.GetItemByName(nameof(Font));
                if (itemFont != null)
                {
                    Font = (Font)itemFont.Value;
                }
            }
        }

        /// <summary>
        /// GridColor must exist before OnThemeChanged runs, because that method sets
        /// GridColor.Color and also creates the brushes and string format Draw needs.
        /// </summary>
        public LadderHeaderRenderer(ScalperGeneralSettings generalSettings)
        {
            GridColor = new ColorResource();

            scalperGeneralSettings = generalSettings;
            낒날냤 = [];

            UseSettingsFromColumn = false;

            totalHeaderRenderer = new 너.너냟();

            OnThemeChanged();
        }

        /// <summary>
        /// Nothing is painted while hidden; otherwise the base paints first and the column cells
        /// are drawn over it.
        /// </summary>
        public override void Draw(Graphics gr)
        {
            if (!Visible)
            {
                return;
            }

            base.Draw(gr);

            // The smoothing mode is switched for the ellipses and restored in the finally block
            // even if drawing throws.
            var originalSmoothingMode = gr.SmoothingMode;
            Font drawFont = Font ?? scalperGeneralSettings.MainTextFont;

            try
            {
                gr.SmoothingMode = SmoothingMode.HighQuality;

                foreach (DOMColumns.DOMColumnBase column in 낒날냤)
                {
                    if (!column.Visible)
                    {
                        continue;
                    }

                    // Columns with no laid-out rectangle are skipped, so none of the drawing
                    // below, including the drag overlay, runs for them.
                    if (column.Rectangle.IsEmpty)
                    {
                        continue;
                    }

                    Font headerFont;
                    StringFormat format;
                    headerFont = UseSettingsFromColumn && column.HeaderFont != null ? column.HeaderFont : drawFont;
                    format = UseSettingsFromColumn ? column.HeaderStringFormat : headerStringFormat;

                    if (column.Rectangle.IsEmpty)
                    {
                        continue;
                    }

                    // A cell takes its horizontal extent from the column but its vertical extent
                    // from the header itself.
                    var rect = new Rectangle(column.Rectangle.X, Rectangle.Y, column.Rectangle.Width, Rectangle.Height);

                    if (!column.UseHeaderLikeTotal)
                    {
                        if (column.IsLoading)
                        {
                            // A 20x20 box inflated by -6 on each side gives an 8x8 dot at (x+6,
                            // y+7); the text area then starts 15 pixels further right.
                            var imageRect = new Rectangle(rect.X, rect.Y + 1, 20, 20);
                            imageRect.Inflate(-6, -6);

                            gr.FillEllipse(blinkState ? loadingBrushOn : loadingBrushOff, imageRect);

                            rect.X += 15;
                            rect.Width -= 15;
                        }

                        // Columns implementing IHeaderCellRenderer paint their own header; others
                        // get their HeaderText, and nothing is drawn when it is empty.
                        if (column is 냤.IHeaderCellRenderer headerColumn)
                        {
                            headerColumn.낿(gr, headerFont, foreBrush, rect, format);
                        }
                        else if (!string.IsNullOrEmpty(column.HeaderText))
                        {
                            gr.DrawString(column.HeaderText, headerFont, foreBrush, rect, format);
                        }
                    }
                    else
                    {
                        totalHeaderRenderer.낿(gr, column, rect, foreBrush, headerFont, format);
                    }

                    // Vertical separator at the column's right edge, followed by the header's top
                    // and bottom lines across the full width.
                    gr.DrawLine(GridColor.Pen, column.Rectangle.Right, Rectangle.Top, column.Rectangle.Right, Rectangle.Bottom);

                    gr.DrawLine(GridColor.Pen, Rectangle.X, Rectangle.Y, Rectangle.Right, Rectangle.Y);
                    gr.DrawLine(GridColor.Pen, Rectangle.X, Rectangle.Bottom - 1, Rectangle.Right, Rectangle.Bottom - 1);

                    // The floating copy is a black box at mouseLocation + dragOffset with the
                    // column's width: dashed gray while over its own slot, dashed accent color
                    // elsewhere.
                    if (isDragging && activeColumn != null)
                    {
                        Pen dottedPen1
                            = new Pen(Color.DarkGray) { DashStyle = DashStyle.Dash };
                        Pen dottedPen2
                            = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor) { DashStyle = DashStyle.Dash };

                        SolidBrush backgroundBrush
                            = new SolidBrush(Color.Black);

                        Rectangle rectangle = new Rectangle(
                            x: mouseLocation.X + (int)dragOffset,
                            Rectangle.Y, activeColumn.Rectangle.Width,
                            Rectangle.Height - 1);

                        gr.FillRectangle(backgroundBrush, rectangle);
                        gr.DrawRectangle(activeColumn != hoverColumn ? dottedPen2 : dottedPen1, rectangle);

                        if (!string.IsNullOrEmpty(activeColumn.HeaderText))
                        {
                            gr.DrawString(activeColumn.HeaderText, headerFont, foreBrush, rectangle, format);
                        }

                        dottedPen2.Width = 2;

                        if (hoverColumn != null && activeColumn != hoverColumn)
                        {
                            // The insertion marker is drawn at the hover column's left or right
                            // edge, depending on the cursor's half; an X of 0 is moved to 1.
                            int insertX = IsLeftInsert ? hoverColumn.Rectangle.Left : hoverColumn.Rectangle.Right;

                            if (insertX == 0)
                            {
                                insertX = 1;
                            }

                            // The marker runs from the header's bottom downward by the dragged
                            // column's height plus the header height.
                            gr.DrawLine(dottedPen2, insertX, Rectangle.Bottom, insertX, activeColumn.Rectangle.Height + Rectangle.Height);
                        }
                    }
                }
            }
            finally
            {
                gr.SmoothingMode = originalSmoothingMode;
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // Clearing the font makes Draw use the general font until settings supply another one.
            Font = null;

            headerStringFormat = new StringFormat(Utils.StringFormatCenterCenter)
            {
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap
            };

            ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            BackColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            GridColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

            loadingBrushOn = new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor);
            loadingBrushOff = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        }

        public override bool ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            // The press point is stored before any early return, because ProcessMouseMove needs it
            // for drag detection even when this handler passes the event on.
            mouseDownLocation = e.Location;

            if (!Rectangle.Contains(e.Location) || isResizing || e.Button != NativeMouseButtons.Left)
            {
                return base.ProcessMouseDown(e);
            }

            // A double-click on a resize border resets that column's width; elsewhere it is passed
            // to the base.
            if (e.Clicks > 1)
            {
                var column = Column(e);
                if (column == null)
                {
                    return base.ProcessMouseDown(e);
                }

                column.ResetWidth();
                return true;
            }

            // This overload finds a column only by a resize border under X, so a single press in
            // the middle of a cell does not start a resize.
            activeColumn = Column(e);
            if (activeColumn == null)
            {
                return base.ProcessMouseDown(e);
            }

            isResizing = true;
            resizeStartWidth = activeColumn.Rectangle.Width;
            resizeStartRight = activeColumn.Rectangle.Right;

            // Capture keeps moves coming after the cursor leaves the header, so the resize
            // continues outside it.
            e.NeedMouseCapture = true;
            return true;
        }

        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            // Moves outside the header are handled here only while a resize or drag is active.
            if (!Rectangle.Contains(e.Location) && !isResizing && !isDragging)
            {
                return base.ProcessMouseMove(e);
            }

            if (isResizing)
            {
                int x = e.X;

                // The cursor is clamped to the header's left edge so the requested width cannot
                // grow from positions left of the strip.
                if (e.X < Rectangle.Left)
                {
                    x = Rectangle.Left;
                }

                var newWidth = x - resizeStartRight;
                activeColumn.RaiseResizeRequested(new 너.ResizeResult(activeColumn, resizeStartWidth + newWidth));

                return true;
            }

            if (!isDragging)
            {
                if (e.Button == NativeMouseButtons.Left && !mouseDownLocation.IsEmpty)
                {
                    if (Rectangle.Contains(mouseDownLocation))
                    {
                        // The drag threshold weighs horizontal distance by its share of the total
                        // movement: dx 60, dy 20 gives k 0.75 and 45, not enough; dx 80, dy 0
                        // gives 80 and starts the drag.
                        int dx = Math.Abs(mouseDownLocation.X - e.Location.X);
                        float dxx = Math.Abs(e.Location.X - mouseDownLocation.X);
                        float dyy = Math.Abs(e.Location.Y - mouseDownLocation.Y);
                        float k = dxx + dyy == 0 ? 0f : dxx / (dxx + dyy);

                        if (dx * k > 50)
                        {
                            isDragging = true;

                            // The dragged column is found at the press X and just inside the
                            // header top, so the press Y does not matter.
                            activeColumn = Column(new Point(mouseDownLocation.X, Rectangle.Top + 1));

                            if (activeColumn != null)
                            {
                                // If no column lies under the press, activeColumn stays null; Draw
                                // then paints no overlay and mouse-up changes nothing.
                                dragOffset = activeColumn.Rectangle.Left - mouseDownLocation.X;
                            }

                            e.NeedMouseCapture = true;
                            return true;
                        }
                    }
                }
            }

            // Hover tracking runs on every handled move; Draw and mouse-up use it for the
            // insertion target.
            mouseLocation = e.Location;
            hoverColumn = Column(new Point(e.Location.X, Rectangle.Top + 1));

            return true;
        }

        public override bool ProcessMouseUp(ScalperMouseNativeEventArgs e)
        {
            // Widths were already applied during the moves, so ending a resize only clears the
            // gesture state.
            if (isResizing)
            {
                isResizing = false;
                activeColumn = null;
                hoverColumn = null;
                mouseDownLocation = Point.Empty;

                return true;
            }

            if (isDragging)
            {
                if (activeColumn != null && hoverColumn != null && activeColumn != hoverColumn)
                {
                    // The dragged column is removed before the hover index is read, so the index
                    // refers to the shortened list: dragging A onto the right half of C in
                    // [A,B,C,D] gives index 1+1 and [B,C,A,D].
                    낒날냤.Remove(activeColumn);

                    int index = 낒날냤.IndexOf(hoverColumn);
                    if (!IsLeftInsert)
                    {
                        index++;
                    }

                    낒날냤.Insert(index, activeColumn);

                    // Every column's ColumnInternalOrdering is set to its new list position so it matches the display
                    // order.
                    for (int i = 0; i < 낒날냤.Count; i++)
                    {
                        낒날냤[i].ColumnInternalOrdering = i;
                    }

                    // Handlers are invoked only when the order actually changed.
                    click?.Invoke();
                }

                isDragging = false;
                activeColumn = null;
                hoverColumn = null;
                mouseDownLocation = Point.Empty;

                return true;
            }

            return base.ProcessMouseUp(e);
        }

        /// <summary>
        /// Returns the tooltip of the first visible column whose full-height header cell contains
        /// the point, or an empty string when none does.
        /// </summary>
        public override string GetToolTip(Point mouseCoords)
        {
            foreach (var col in 낒날냤)
            {
                if (
                    col.Visible &&
                    new Rectangle(col.Rectangle.X, Rectangle.Y, col.Rectangle.Width, Rectangle.Height).Contains(mouseCoords))
                {
                    return col.ToolTip;
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// The split cursor shows during a resize or over a border that the resize overload of
        /// Column would also accept.
        /// </summary>
        public override NativeCursors GetCursor(Point location)
        {
            if (!Rectangle.Contains(location))
            {
                return base.GetCursor(location);
            }

            if (isResizing)
            {
                return NativeCursors.VSplit;
            }

            DOMColumns.DOMColumnBase column = null;
            foreach (var v in 낒날냤)
            {
                if (!v.Resizable)
                {
                    continue;
                }

                if (v.ResizeTempDisabled)
                {
                    continue;
                }

                if (!v.IsOnResizeBorder(location.X))
                {
                    continue;
                }

                column = v;
                break;
            }

            if (column != null)
            {
                return NativeCursors.VSplit;
            }

            return base.GetCursor(location);
        }

        /// <summary>
        /// Column-specific items come first, followed by a separator, then one checkable entry per
        /// manageable, non-hidden column; separator columns become menu separators.
        /// </summary>
        public override IEnumerable<NativeMenuItem> GetMenuItems(NativeMouseEventArgs e)
        {
            if (!AllowSetColumnsVisibility)
            {
                return null;
            }

            if (!Rectangle.Contains(e.Location))
            {
                return null;
            }

            var result = new List<NativeMenuItem>();

            var column = Column(e.Location);
            if (column != null)
            {
                var menus = column.GetMenuItems();
                if (menus != null)
                {
                    result.AddRange(menus.ToArray());
                    result.Add(new NativeMenuSeparator());
                }
            }

            foreach (var c in 낒날냤)
            {
                if (!c.AllowManageVisibility)
                {
                    continue;
                }

                if (c.Hidden)
                {
                    continue;
                }

                if (c.IsSeparator)
                {
                    result.Add(new NativeMenuSeparator());
                    continue;
                }

                var item = new NativeMenuItem
                {
                    Text = loc._(c.DefaultHeaderText),
                    IsCheckable = true,
                    Checked = c.Visible,
                    ClickType = NativeMenuClickType.Classic,
                    Action = (_) =>
                    {
                        // When the item reports unchecked and exactly one non-separator column is
                        // visible, the toggle is refused and the check mark is resynced to the
                        // column's state.
                        if (!((NativeMenuItem)_).Checked)
                        {
                            if (낒날냤.Where(cc => !cc.IsSeparator).Where(cc => cc.Visible).Count() == 1)
                            {
                                ((NativeMenuItem)_).Checked = c.Visible;
                                return;
                            }
                        }

                        // Otherwise the column's visibility flips and the check mark follows it.
                        c.Visible = !c.Visible;
                        ((NativeMenuItem)_).Checked = c.Visible;
                    }
                };

                result.Add(item);
            }

            return result;
        }

        /// <summary>
        /// Each tick flips the state, so a loading column's dot alternates between the warning
        /// color and the secondary background color.
        /// </summary>
        public override void TickAsync()
        {
            blinkState = !blinkState;
        }

        /// <summary>
        /// Returns the first visible column whose rectangle, stretched to the header's vertical
        /// span, contains the point, or null when none does.
        /// </summary>
        DOMColumns.DOMColumnBase Column(Point a)
        {
            foreach (var column in 낒날냤)
            {
                Rectangle rect = column.Rectangle;
                rect.Height = Rectangle.Height;
                rect.Y = Rectangle.Y;

                if (!column.Visible)
                {
                    continue;
                }

                if (rect.Contains(a))
                {
                    return column;
                }
            }

            return null;
        }

        /// <summary>
        /// Matches by X alone: returns the first visible, resizable, not temporarily disabled
        /// column whose resize border lies under the cursor, or null.
        /// </summary>
        DOMColumns.DOMColumnBase Column(ScalperMouseNativeEventArgs a)
        {
            return 낒날냤
                .Where(x => x.Visible)
                .Where(x => x.Resizable)
                .Where(x => !x.ResizeTempDisabled)
                .FirstOrDefault(x => x.IsOnResizeBorder(a.X));
        }
    }
}
