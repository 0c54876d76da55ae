/*
 * Draws a floating toolbar over the chart for the single selected drawing tool and routes mouse
 * input to it. When the chart's selected tools change, Draw rebuilds one or more buttons per
 * context setting plus fixed action buttons. Each draw lays out the toolbar, stores the rectangles
 * of the buttons and popup options, and draws any expanded drop-down popup. The mouse handlers
 * then hit-test against those stored rectangles, so they act on the last drawn layout.
 * ContextToolbarSettingItemContainer keeps the tool's setting list and applies the relations
 * between those settings whenever the list is replaced.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.ToolbarToolTypes;
using TradingPlatform.PresentationLayer.Plugins.ChartTools;
using BusinessChart = TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartDrawingSettingsToolbarRenderer : ChartBaseRenderer
    {
        private const int ToolbarHeight = 30;
        private const int ToolbarBorderThickness = 1;
        private const int PopupItemHeight = 20;
        private const int PopupMinWidth = 60;
        private const int PopupBorderSize = 1;
        private const int ItemBorderThickness = 1;
        private const int ItemMargin = 8;
        private const int ContextMenuMarginLeft = 5;
        private const int ContextMenuMarginTop = 5;
        private const int ContextMenuItemHeight = 24;

        private readonly Chart chart;
        private ToolView activeToolView;
        private readonly List<ToolButton> buttons = new List<ToolButton>();
        /// <summary>
        /// Filled during each draw and cleared before it, so hit tests only see buttons that were
        /// drawn last time.
        /// </summary>
        private readonly Dictionary<Rectangle, ToolButton> buttonAreas = new Dictionary<Rectangle, ToolButton>();
        private readonly Dictionary<Rectangle, ToolbarMenuOption> menuOptionAreas = new Dictionary<Rectangle, ToolbarMenuOption>();
        private Rectangle hoveredButtonRect = Rectangle.Empty;
        private ToolButton hoveredButton;
        private ToolbarMenuOption hoveredOption;
        private string toolTip;
        /// <summary>
        /// -1 means the toolbar has not been placed yet; GetToolbarLocation then picks a default
        /// position and stores it here.
        /// </summary>
        private int toolbarX = -1;
        private int toolbarY = -1;
        private Rectangle dragHandleRect = Rectangle.Empty;
        private bool isDragging;
        /// <summary>
        /// Offset of the grab point from the drag handle's corner, so the toolbar keeps the same
        /// spot under the cursor while it moves.
        /// </summary>
        private Point dragOffset;
        private Rectangle popupRect = Rectangle.Empty;
        private Rectangle toolbarRect = Rectangle.Empty;
        /// <summary>
        /// Only one drop-down can be expanded at a time; null means no popup is open.
        /// </summary>
        private DropDownToolButton expandedButton;
        /// <summary>
        /// Created only in ThemeChanged, so drawing depends on ThemeChanged having run first; GDI+
        /// fill calls throw on a null brush.
        /// </summary>
        private SolidBrush currentOptionBrush, hoveredOptionBrush, backgroundBrush;
        private Pen dragHandlePen;
        private ContextToolbarSettingItemContainer settingContainer;
        /// <summary>
        /// Area the toolbar may be placed in, recomputed on every draw from the price-scale layout
        /// and the height above the time scale.
        /// </summary>
        private Rectangle allowedArea = Rectangle.Empty;

        public Chart Chart => chart;
        public ToolView ActiveToolView
        {
            get => activeToolView; private set => activeToolView = value;
        }


        public ChartDrawingSettingsToolbarRenderer(Chart chart)
        {
            this.chart = chart;
            this.buttons = new List<ToolButton>();
            this.settingContainer = new ContextToolbarSettingItemContainer();
        }

        /// <summary>
        /// The button list is rebuilt only when the active tool view changes, not on every draw.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (UpdateActiveToolView())
            {
                this.RebuildButtons();
            }

           this.DrawToolbar(gr, windowsContainer);

            base.Draw(gr, window, windowsContainer, advParams);
        }

        private void DrawToolbar(Graphics graphics, ChartWindowsContainerBase container)
        {
            // Reset before drawing so that a popup which is no longer expanded stops counting as
            // part of the renderer area.
            this.popupRect = Rectangle.Empty;
            var  availableHeight = GetAvailableHeight(container);
            

            var layoutInfo = this.Chart.GetChartPriceScaleLayoutInfo(graphics);
            this.allowedArea = new Rectangle(layoutInfo.PreferredWidthScalesLeft, container.Rectangle.X, container.mainWindow.ClientRectangle.Width, availableHeight);

            this.buttonAreas.Clear();
            this.menuOptionAreas.Clear();

            // With no active tool, any open popup is collapsed and nothing is drawn; the maps
            // cleared above leave nothing to hover or click.
            if (!IsActive)
            {
                this.ToggleContextMenu();
                return;
            }

            var visibleButtons = this.buttons.Where(button => button.IsVisible).ToList();
            var buttonsWidth = 0;
            // Each visible button takes its own width plus a 1 px border, matching the step
            // DrawButton returns.
            visibleButtons.ForEach(button => buttonsWidth += button.Width + ToolbarBorderThickness);
            var toolbarWidth = buttonsWidth + this.dragHandleRect.Width + 3;

            var toolbarSize = new Size(toolbarWidth, ToolbarHeight);
            var location = this.GetToolbarLocation(toolbarSize);
            this.toolbarRect = new Rectangle(location, toolbarSize);

            graphics.FillRectangle(this.backgroundBrush, toolbarRect);
            var x = this.DrawDragHandle(graphics, location);
            foreach (var button in visibleButtons)
            {
                Point buttonLocation = location;
                buttonLocation.X = x;
                x = DrawButton(button, graphics, buttonLocation);
            }
        }
        private int DrawDragHandle(Graphics graphics, Point location)
        {
            this.dragHandleRect = new Rectangle(location.X, location.Y, 9, ToolbarHeight);
            graphics.DrawLine(this.dragHandlePen, dragHandleRect.X + 3, dragHandleRect.Top + 7, dragHandleRect.X + 3, dragHandleRect.Bottom - 7);
            graphics.DrawLine(this.dragHandlePen, dragHandleRect.Right - 3, dragHandleRect.Top + 7, dragHandleRect.Right - 3, dragHandleRect.Bottom - 7);
            var nextX = dragHandleRect.Right + 3 + ToolbarBorderThickness;
            return nextX;
        }
        private int DrawButton(ToolButton button, Graphics graphics, Point location)
        {
            // The expansion flag is set before the button draws itself so it can render its
            // expanded state.
            if (button is DropDownToolButton dropDownButton)
            {
                dropDownButton.IsContextMenuExpanded = button == this.expandedButton;
            }

            var buttonRect = button.Draw(graphics, location, button == this.hoveredButton);
            if (button == expandedButton)
            {
                // The popup is drawn straight after its own button, and DrawPopup records the
                // option rectangles that ProcessMouseMove uses.
                this.DrawPopup(expandedButton, graphics, buttonRect);
            }

            this.buttonAreas[buttonRect] = button;
            return location.X + buttonRect.Width + ToolbarBorderThickness;
        }

        private void DrawPopup(DropDownToolButton button, Graphics graphics, Rectangle buttonRect)
        {
            if (button == null)
            {
                return;
            }
            var options = button.GetOptions().ToList();
            // Each option takes 21 px: a 20 px item row plus a 1 px step between rows.
            var popupHeight = options.Count * 21;
            var popupY = buttonRect.Y - popupHeight - ItemMargin;
            var isBelow = false;
            // If the popup does not fit above the button it goes below the toolbar, and the
            // options are reversed so that the same option stays nearest the button. Example: 3
            // options give a height of 63; with the button at y=40, y=40-63-8=-31, so the popup
            // moves down to 40+30+1+8=79.
            if (popupY < 0)
            {
                popupY = buttonRect.Y + ToolbarHeight + ToolbarBorderThickness + ItemMargin;
                options.Reverse();
                isBelow = true;
            }

            this.DrawPopupArrow(graphics, buttonRect.X + buttonRect.Width / 2, isBelow ? popupY : buttonRect.Y - 5, isBelow);
            var popupWidth = PopupMinWidth;
            foreach (var option in options)
            {
                // Adds 5 px of padding on each side of the measured text; the width never falls
                // below PopupMinWidth (60).
                var textWidth = (int)graphics.MeasureString(option.Text, TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.UbuntuMedium10).Width + ContextMenuMarginTop + ContextMenuMarginTop;
                popupWidth = Math.Max(popupWidth, textWidth);
            }

            // Centres the popup over the button: an 80 px popup over a 30 px button starts 25 px
            // left of the button.
            var popupX = buttonRect.X - (popupWidth - buttonRect.Width) / 2;
            var itemY = popupY;
            this.popupRect = new Rectangle(popupX, popupY, popupWidth, popupHeight);
            graphics.FillRectangle(this.backgroundBrush, popupRect);
            foreach (var option in options)
            {
                // Options are matched through the button's own Compare, not by reference, so the
                // hovered option can be found by value.
                var isHovered = button.Compare(option.Value, hoveredOption?.Value) == 0;
                var isCurrent = button.IsCurrent(option);
                var itemRect = new Rectangle(popupX, itemY, popupWidth, PopupItemHeight);
                if (isCurrent)
                {
                    // The current option is filled first and the hover fill is painted over it, so
                    // hovering over the current row shows the hover colour on top.
                    graphics.FillRectangle(this.currentOptionBrush, itemRect);
                }

                if (isHovered)
                {
                    graphics.FillRectangle(this.hoveredOptionBrush, itemRect);
                }

                var textRect = itemRect;
                // Lifts the text by 2 px inside the row before drawing it centred.
                textRect.Y -= ToolbarBorderThickness + ToolbarBorderThickness;
                graphics.DrawString(option.Text, TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.UbuntuMedium10, new SolidBrush(Color.White), textRect, Utils.StringFormatCenterCenter);
                itemY += 21;
                this.menuOptionAreas[itemRect] = option;
            }
        }

        /// <summary>
        /// Fills a small triangle 8 px wide and 5 px tall that links the popup to its button.
        /// pointsUp is used when the popup lies below the toolbar, and its tip then sits 5 px above
        /// y.
        /// </summary>
        private void DrawPopupArrow(Graphics graphics, int x, int y, bool pointsUp)
        {
            GraphicsPath path = new GraphicsPath();
            if (pointsUp)
            {
                path.AddLine(x - ItemMargin / 2, y, ItemMargin / 2, y);
                path.AddLine(x + ItemMargin / 2, y, x, y - 5);
                path.AddLine(x, y - 5, x - ItemMargin / 2, y);
            }
            else
            {
                path.AddLine(x - ItemMargin / 2, y - 5, x + ItemMargin / 2, y - 5);
                path.AddLine(x + ItemMargin / 2, y - 5, x, y);
                path.AddLine(x, y, x - ItemMargin / 2, y - 5);
            }

            graphics.FillPath(this.backgroundBrush, path);
        }

        public override bool ProcessMouseDown(BusinessChart.ChartMouseNativeEventArgs e)
        {
            if (!IsRendererArea(e.Location))
            {
                return base.ProcessMouseDown(e);
            }

            // The drag handle is checked before the Visible and active-tool tests. Pressing it
            // collapses any popup and starts a drag that ProcessMouseMove carries on.
            if (e.Button == NativeMouseButtons.Left && this.dragHandleRect.Contains(e.Location))
            {
                this.ToggleContextMenu();
                this.isDragging = true;
                this.dragOffset = new Point(e.Location.X - this.dragHandleRect.Left, e.Location.Y - this.dragHandleRect.Top);
                return true;
            }

            if (!Visible || e.Button != NativeMouseButtons.Left || HasNoActiveTool())
            {
                return base.ProcessMouseDown(e);
            }

            // A click on an option of the open popup selects that value and then collapses the
            // popup; the option clicked is the one hovered during the last mouse move.
            if (this.expandedButton != null && this.hoveredOption != null)
            {
                this.expandedButton.SelectValue(this.hoveredOption.Value);
                this.ToggleContextMenu();
                return true;
            }

            if (this.hoveredButton == null)
            {
                return base.ProcessMouseDown(e);
            }

            if (this.hoveredButton is DropDownToolButton dropDownButton)
            {
                // Menu buttons open a separate context menu through an application command instead
                // of the inline popup. That menu goes above the button, or below it when there is
                // no room above, and it moves one button width to the right when the space below
                // is shorter than the menu.
                if (dropDownButton is MenuToolButton menuButton && !this.hoveredButtonRect.IsEmpty)
                {
                    var contextMenu = menuButton.CreateContextMenu();
                    // Menu height is estimated at 24 px per item.
                    var menuHeight = contextMenu.Items.Count * ContextMenuItemHeight;
                    var menuX = hoveredButtonRect.X - ContextMenuMarginLeft;
                    var menuY = hoveredButtonRect.Y - menuHeight - PopupItemHeight;
                    if (menuY < 0)
                    {
                        menuY = hoveredButtonRect.Y + hoveredButtonRect.Height + 2;
                        if (this.Chart.windowsContainer.Rectangle.Height - menuY < menuHeight)
                        {
                            menuX += hoveredButtonRect.Width;
                        }
                    }

                    contextMenu.Position = this.Chart.PointToScreen(menuX, menuY);
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                    {
                        Name = g.qf.낲(),
                        Parameters = new PluginParameters(g.qf.낽(), contextMenu)
                    });
                }
                else
                {
                    this.ToggleContextMenu(this.hoveredButton);
                }
            }
            else
            {
                // A plain button closes any open popup before running its action.
                this.ToggleContextMenu();
                this.hoveredButton.ProcessAction();
            }

            return true;
        }

        public override bool ProcessMouseUp(BusinessChart.ChartMouseNativeEventArgs e)
        {
            // A drag always ends on mouse up, whatever button was released and wherever it
            // happened.
            isDragging = false;
            // The release is consumed only when it happens over a hovered toolbar button with a
            // tool active; otherwise it goes to the base renderer.
            var result = IsRendererArea(e.Location) && Visible && e.Button == NativeMouseButtons.Left && hoveredButton != null && !HasNoActiveTool()
                ? true
                : base.ProcessMouseUp(e);

            return result;
        }

        public override bool ProcessMouseMove(BusinessChart.ChartMouseNativeEventArgs e)
        {
            if (isDragging)
            {
                this.MoveToolbar(e.Location);
                return true;
            }

            // Hover state is worked out from the rectangles of the last draw, and the tooltip
            // follows the hovered button.
            this.hoveredButton = FindButton(e.Location, out this.hoveredButtonRect);
            this.hoveredOption = FindMenuOption(e.Location);
            this.toolTip = hoveredButton?.ToolTip;

            return base.ProcessMouseMove(e);
        }
        /// <summary>
        /// Turns the cursor position into the toolbar's top-left corner using the grab offset, then
        /// keeps it within allowedArea. Example: an offset of (4,10) and a cursor at (100,50) give
        /// (96,40). Only the stored toolbarX and toolbarY change; the next draw uses them.
        /// </summary>
        private void MoveToolbar(Point location)
        {
            var x = location.X - dragOffset.X;
            var y = location.Y - dragOffset.Y;

            if (x < allowedArea.Left)
            {
                x = allowedArea.Left;
            }
            else if (x > allowedArea.Right)
            {
                x = allowedArea.Right - toolbarRect.Width;
            }

            if (y < allowedArea.Top)
            {
                y = allowedArea.Top;
            }
            else if (y > allowedArea.Bottom)
            {
                y = allowedArea.Bottom - toolbarRect.Height;
            }

            toolbarX = x;
            toolbarY = y;
        }

        public override void ThemeChanged(bool applyToTable)
        {
            // New brushes and a new pen are created each time the theme changes, and then every
            // existing button is told to update its theme.
            currentOptionBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
            hoveredOptionBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
            backgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentColor);
            dragHandlePen = new Pen(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
            foreach (var button in this.buttons)
            {
                button.ThemeChanged();
            }

            base.ThemeChanged(applyToTable);
        }

        public override void Localize()
        {
            foreach (var button in this.buttons)
            {
                button.Localize();
            }

            base.Localize();
        }

        internal override string GetToolTip(BusinessChart.ChartMouseNativeEventArgs e)
        {
            return this.toolTip ?? base.GetToolTip(e);
        }

        internal override NativeCursors GetCursor(BusinessChart.ChartMouseNativeEventArgs e)
        {
            // Shows the move cursor while dragging or over the drag handle, and the default arrow
            // over any button or option.
            return this.isDragging || IsRendererArea(e.Location) && this.dragHandleRect.Contains(e.Location) ? NativeCursors.SizeAll :
                this.hoveredOption != null || this.hoveredButton != null ? NativeCursors.Default :
                base.GetCursor(e);
        }

        private bool IsActive
        {
            // True only for a visible tool view that has a data cache tool, while the chart's
            // tools renderer is also visible.
            get => ActiveToolView?.dataCacheTool != null && ActiveToolView.Visible && this.Chart?.ToolsRenderer?.Visible == true;
        }
        /// <summary>
        /// Called with no argument it collapses the popup. Called with the expanded button it
        /// collapses that button. Called with any other button it expands that one, and a button
        /// that is not a drop-down collapses the popup, because the `as` cast gives null.
        /// </summary>
        private void ToggleContextMenu(ToolButton button = null)
        {
            if (button == null)
            {
                this.expandedButton = null;
                return;
            }

            var isExpanded = this.expandedButton == button;
            this.expandedButton = isExpanded ? null : button as DropDownToolButton;
        }
        private T AddButton<T>() where T : ToolButton, new()
        {
            var button = new T();
            this.AddButton(button);
            return button;
        }

        /// <summary>
        /// New buttons are themed and localised before they are added, so they match the current
        /// theme and language even though ThemeChanged and Localize only reach buttons that already
        /// exist.
        /// </summary>
        private void AddButton(ToolButton button)
        {
            button.Initialize(this);
            button.ThemeChanged();
            button.Localize();
            this.buttons.Add(button);
        }

        /// <summary>
        /// A tool view becomes active only when exactly one tool is selected; none or several clear
        /// it. A null list leaves the current one unchanged.
        /// </summary>
        private void SelectActiveToolView(List<ToolView> selectedTools)
        {
            if (selectedTools == null)
            {
                return;
            }

            ActiveToolView = selectedTools.Count == 1 ? selectedTools[0] : null;
        }
        /// <summary>
        /// Returns true when the active view changed. It unsubscribes from the previous tool here,
        /// because RebuildButtons subscribes to the new one.
        /// </summary>
        private bool UpdateActiveToolView()
        {
            var previousToolView = ActiveToolView;
            this.SelectActiveToolView(Chart?.AllWindowsSelectedTools);

            if (previousToolView != ActiveToolView)
            {
                if (previousToolView is {dataCacheTool : not null})
                {
                    previousToolView.dataCacheTool.OnSettingsChanged -= this.OnToolSettingsChanged;
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// When there is no active view or tool, the method returns with the list left empty, so
        /// the toolbar shows no buttons.
        /// </summary>
        private void RebuildButtons()
        {
            this.buttons.Clear();
            if (ActiveToolView == null) return;
            var tool = ActiveToolView.dataCacheTool;
            if (tool ==null) return;
            this.settingContainer.Settings = tool.ContextSettings;
            foreach (var setting in this.settingContainer.Settings)
            {
                switch (setting)
                {
                    // Setting types map to button sets: a pair colour gives two buttons, line
                    // options give three (colour, width, style), and a setting of a type not
                    // listed gets no button.
                    case TradingPlatform.BusinessLayer.SettingItemColor color:
                        this.AddButton(new ColorToolButton(color));
                        break;
                    case TradingPlatform.BusinessLayer.SettingItemAction action:
                        this.AddButton(new ActionToolButton(action));
                        break;
                    case TradingPlatform.BusinessLayer.SettingItemPairColor pairColor:
                        this.AddButton(new PairColorFirstToolButton(pairColor));
                        this.AddButton(new PairColorSecondToolButton(pairColor));
                        break;
                    case TradingPlatform.BusinessLayer.SettingItemBoolean _:
                    case TradingPlatform.BusinessLayer.SettingItemBooleanLocalized _:
                        this.AddButton(new BooleanToolButton(setting)
                        {
                            Image = ActiveToolView.dataCacheTool.Image[setting.Name] as string,
                            ActiveStateImage = ActiveToolView.dataCacheTool.ActiveImage[setting.Name] as string
                        });
                        break;
                    case TradingPlatform.BusinessLayer.SettingItemLineOptions lineOptions:
                        this.AddButton(new LineColorToolButton(lineOptions));
                        this.AddButton(new LineWidthToolButton(lineOptions));
                        this.AddButton(new LineStyleToolButton(lineOptions));
                        break;
                    case TradingPlatform.BusinessLayer.SettingItemSelectorLocalized selector:
                        this.AddButton(new SelectorToolButton(selector));
                        break;
                }
            }

            if (ActiveToolView.dataCacheTool.IsTemplateAllowed)
            {
                this.AddButton(new TemplateToolButton(this.Chart));
            }

            if (ActiveToolView.dataCacheTool.IsCloneAllowed)
            {
                this.AddButton<CloneToolButton>();
            }

            // These three buttons are added for every tool; template and clone buttons are added
            // only when the tool allows them.
            this.AddButton<SaveAsPresetToolButton>();
            this.AddButton<CopyToolButton>();
            this.AddButton<LockToolButton>();

            // Orders buttons by SortIndex. Buttons made from the same setting, such as the three
            // line-option buttons, are ordered by GroupButtonSortIndex. Any other pair counts as
            // equal, and List.Sort is not stable, so equal buttons may change order.
            this.buttons.Sort((first, second) =>
            {
                if (first.SortIndex != second.SortIndex)
                {
                    return first.SortIndex.CompareTo(second.SortIndex);
                }

                if (first is SettingToolButton firstSetting)
                {
                    if (second is SettingToolButton secondSetting)
                    {
                        if (firstSetting.SettingItem.Name == secondSetting.SettingItem.Name)
                        {
                            return first.GroupButtonSortIndex.CompareTo(second.GroupButtonSortIndex);
                        }
                    }
                }

                return 0;
            });
            ActiveToolView.dataCacheTool.OnSettingsChanged += this.OnToolSettingsChanged;
        }

        /// <summary>
        /// Refreshes the existing buttons from the new settings without rebuilding the set.
        /// Assigning Settings also rebuilds and reapplies the setting relations.
        /// </summary>
        private void OnToolSettingsChanged(DataCacheTool tool)
        {
            this.settingContainer.Settings = tool.ContextSettings;
            this.buttons.ForEach(UpdateButton);
        }

        private ToolButton FindButton(Point point, out Rectangle buttonRect)
        {
            try
            {
                // The default pair found on a miss has a null button, and that case is mapped to
                // an empty rectangle.
                KeyValuePair<Rectangle, ToolButton> area = this.buttonAreas.FirstOrDefault(pair => pair.Key.Contains(point));
                buttonRect = area.Value != null ? area.Key : Rectangle.Empty;
                return area.Value;
            }
            catch
            {
                buttonRect = Rectangle.Empty;
                return null;
            }
        }
        private ToolbarMenuOption FindMenuOption(Point point)
        {
            try
            {
                var area = this.menuOptionAreas.FirstOrDefault(pair => pair.Key.Contains(point));
                return area.Value;
            }
            catch
            {
                return null;
            }
        }

        public bool IsRendererArea(Point p)
        {
            // Covers the toolbar and the popup, so that clicks on popup options that hang outside
            // the toolbar are still handled here.
            return IsActive && (this.toolbarRect.Contains(p.X, p.Y) || this.popupRect.Contains(p.X, p.Y));
        }
        public bool ShouldHideCrosshair(Point p)
        {
            return this.isDragging || IsRendererArea(p);
        }
        /// <summary>
        /// Places a popup of the given size above the toolbar in screen coordinates, 5 px from it,
        /// or 5 px below the toolbar when it would go past the top of the screen.
        /// </summary>
        public Point GetPopupLocation(Size popupSize, Chart c)
        {
            Point location = c.PointToScreen(this.toolbarRect.Location.X, this.toolbarRect.Location.Y);
            var y = location.Y - popupSize.Height - ContextMenuMarginTop;
            if (y < 0)
            {
                y = location.Y + this.toolbarRect.Height + ContextMenuMarginTop;
            }

            location.Y = y;
            return location;
        }

        /// <summary>
        /// Only the stored position is defaulted: on first use the toolbar goes to the bottom of
        /// the area and is centred horizontally, for example (800-300)/2=250 for a 300 px toolbar
        /// in an 800 px area. The limit against the bottom and right edges is applied to the
        /// returned point only, so the stored position is kept when the area grows back.
        /// </summary>
        private Point GetToolbarLocation(Size toolbarSize)
        {
            var area = this.allowedArea;
            if (this.toolbarY == -1)
            {
                this.toolbarY = area.Bottom - toolbarSize.Height;
            }

            var y = this.toolbarY;
            if (this.toolbarY > area.Bottom - toolbarSize.Height)
            {
                y = area.Bottom - toolbarSize.Height;
            }

            if (this.toolbarX < 0)
            {
                this.toolbarX = (area.Width - toolbarSize.Width) / 2;
            }

            var x = this.toolbarX;
            if (this.toolbarX > area.Right - toolbarSize.Width)
            {
                x = area.Right - toolbarSize.Width;
            }

            return new Point(x, y);
        }

        private bool HasNoActiveTool()
        {
            return ActiveToolView == null;
        }

        /// <summary>
        /// The toolbar may use the height down to the top of the time scale, or the whole container
        /// when there is no time-scale renderer.
        /// </summary>
        private static int GetAvailableHeight(ChartWindowsContainerBase container)
        {
            return container.Renderers.OfType<ChartTimeScaleRenderer>().FirstOrDefault()?.Rectangle.Top ?? container.Rectangle.Height;
        }
        private void UpdateButton(ToolButton button)
        {
            button.Update(this.settingContainer.Settings);
        }
    }

    /// <summary>
    /// Holds the tool's setting list and two maps of parent-child relations keyed by setting name.
    /// Replacing the list rebuilds both maps and runs each top-level setting through its relations.
    /// </summary>
    public class ContextToolbarSettingItemContainer
    {
        private IList<TradingPlatform.BusinessLayer.SettingItem> settings;
        private readonly Dictionary<string, List<TradingPlatform.BusinessLayer.SettingItem>> childrenByParent;
        private readonly Dictionary<string, List<TradingPlatform.BusinessLayer.SettingItem>> parentsByChild;
        public IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            get => settings;
            set
            {
                // A null list is ignored, so the previous settings and relations stay in place.
                if (value == null)
                {
                    return;
                }

                this.settings = value;
                BuildRelations(this.settings, childrenByParent, parentsByChild);
                foreach (var setting in settings)
                {
                    this.ApplyRelations(setting, true);
                }
            }
        }

        public ContextToolbarSettingItemContainer()
        {
            this.childrenByParent = new Dictionary<string, List<TradingPlatform.BusinessLayer.SettingItem>>();
            this.parentsByChild = new Dictionary<string, List<TradingPlatform.BusinessLayer.SettingItem>>();
        }

        /// <summary>
        /// For each child of the setting, calls the child's relation check with all of that child's
        /// parents. If the check returns true, the same pass runs on that child's own children. A
        /// child found in childrenByParent always has a parents entry, because BuildRelations fills
        /// both maps together.
        /// </summary>
        private void ApplyRelations(TradingPlatform.BusinessLayer.SettingItem setting, bool value)
        {
            if (setting == null)
            {
                return;
            }

            if (this.childrenByParent.TryGetValue(setting.Name, out var children))
            {
                foreach (var child in children)
                {
                    this.parentsByChild.TryGetValue(child.Name, out var parents);
                    if (child.Relation.CheckRelation(child, setting, value, parents.ToArray()))
                    {
                        this.ApplyRelations(child, value);
                    }
                }
            }
        }

        private static void BuildRelations(IList<TradingPlatform.BusinessLayer.SettingItem> settings, Dictionary<string, List<TradingPlatform.BusinessLayer.SettingItem>> childrenByParent, Dictionary<string, List<TradingPlatform.BusinessLayer.SettingItem>> parentsByChild)
        {
            childrenByParent.Clear();
            parentsByChild.Clear();

            // Groups are expanded so that settings nested inside groups can be parents or children
            // too.
            var allSettings = settings.ExpandGroups().ToList();

            foreach (var child in allSettings)
            {
                if (child.Relation == null)
                {
                    continue;
                }

                foreach (var parentName in child.Relation.ParentSettingsNames)
                {
                    // Parent names that match no setting are skipped. A parent named twice for one
                    // child is added twice to both maps.
                    var parent = allSettings.GetItemByName(parentName);
                    if (parent == null)
                    {
                        continue;
                    }

                    if (childrenByParent.TryGetValue(parent.Name, out var children))
                    {
                        children.Add(child);
                    }
                    else
                    {
                        childrenByParent.Add(parent.Name, new List<TradingPlatform.BusinessLayer.SettingItem> { child });
                    }

                    if (parentsByChild.TryGetValue(child.Name, out var parents))
                    {
                        parents.Add(parent);
                    }
                    else
                    {
                        parentsByChild.Add(child.Name, new List<TradingPlatform.BusinessLayer.SettingItem> { parent });
                    }
                }
            }
        }
    }
}
