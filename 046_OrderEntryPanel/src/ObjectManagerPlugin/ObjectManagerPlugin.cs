/*
 * Lists the drawings, indicators and overlays of one chart as rows in an HTML-templated window,
 * with one ItemViewController per row whose Tag holds the chart object it stands for. Populate
 * takes the chart from the "PARAMETER" argument, subscribes to the chart's change events, builds
 * three group templates and fills them, and later chart events rebuild only the affected groups.
 * Row actions such as toggling visibility, removing and showing on the chart are run as commands
 * through chart.CommandProcessor. Drawings can be filtered by type and by a cutoff date, and
 * filtering only toggles row visibility; "Remove filtered" then removes the drawings behind the
 * visible rows. Initialize must run before Populate and Localize, because both use the button
 * controllers it creates.
 */
#nullable disable
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Extensions;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.BusinessLayer.Chart;

namespace ObjectManagerPlugin
{
    /// <summary>
    /// Keeps one list of row controllers per group. Each list stays null until its group first has
    /// items, and after that it is emptied but kept, which is why every access checks for null.
    /// </summary>
    public class ObjectManagerPlugin : Plugin
    {
        /// <summary>
        /// Element ids in the HTML template that the button, group and not-found controls bind to.
        /// </summary>
        private const string ALL_OBJECTS_ID = "all_objects";
        private const string UNTIL_DATE_ID = "until_date";
        private const string REMOVE_ID = "remove";
        private const string GROUP_ID = "group";
        private const string ID_NOT_FOUND_BLOCK = "notFoundBlock";
        private const string DRAWING_TYPES_SELECTOR_ID = "drawing_types_selector";
        /// <summary>
        /// Each group value is used as the group element's id, as the prefix of its child ids
        /// (":label", ":header", ":childs"), and as the label text passed through loc._ in
        /// UpdateCount.
        /// </summary>
        private static readonly string indicatorsGroupId = loc.key("Indicators");
        private static readonly string drawingsGroupId = loc.key("Drawings");
        private static readonly string overlaysGroupId = loc.key("Overlays");
        /// <summary>
        /// Texts for the window column; for a sub window, SetLocalizedText appends the window
        /// number after windowSub.
        /// </summary>
        private static readonly string windowMain = loc.key("Main");
        private static readonly string windowSub = loc.key("Sub");

        private Chart chart;
        private List<ItemViewController> overlays;
        private List<ItemViewController> drawings;
        private List<ItemViewController> indicators;
        /// <summary>
        /// Tracks whether each group is collapsed. It flips on every header click and is reset to
        /// false whenever the group is rebuilt with items.
        /// </summary>
        private bool isIndicatorsCollapsed;
        private bool isOveralysCollapsed;
        private bool isDrawingsCollased;
        private ButtonViewController allObjectsButton;
        private ButtonViewController untilDateButton;
        private ButtonViewController removeButton;
        private FilterDrawingTypesButtonViewController filterDrawingTypesButtonViewController;
        /// <summary>
        /// UTC cutoff for the drawing filter. DateTime.MaxValue means no date filter, and
        /// GetUntilDateButtonText and the "Remove filtered" menu item both test for that value.
        /// </summary>
        private DateTime untilDate = DateTime.MaxValue;
        /// <summary>
        /// Running counters appended to row ids and never reset, so ids stay distinct across
        /// rebuilds: two drawings get ":0" and ":1" on the first populate and ":2" and ":3" after
        /// the next rebuild.
        /// </summary>
        private int drawingIndex;
        private int indicatorCount;
        private int overlayIndex;

        public override Size DefaultSize => new Size(345, 490);

        /// <summary>
        /// A null list makes the lifted comparison null &gt; 0 evaluate to false, so these are
        /// false both before the first populate and after a list is cleared.
        /// </summary>
        private bool HasIndicators => indicators?.Count > 0;
        private bool HasOverlays => overlays?.Count > 0;
        private bool HasDrawings => drawings?.Count > 0;
        private bool HasObjects =>
            HasIndicators ||
            HasOverlays ||
            HasDrawings;

        /// <summary>
        /// Static descriptor: the window opens at the cursor, uses layoutObjectManager.html and is
        /// not cached.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "ObjectManagerPlugin",
                Title = loc.key("Object manager"),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Auto,
                    CachingBehavior = CachingBehavior.None,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ToCursor
                },
                TemplateName = "layoutObjectManager.html",
                FolderName = "ChartPanel"
            };
        }

        /// <summary>
        /// Binds each button controller to its template element and hooks its handler. The type
        /// filter gets this plugin as OwnerPlugin, and its AplyFiltration event drives the drawing
        /// filter.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            allObjectsButton = new ButtonViewController(Window.Browser, ALL_OBJECTS_ID);
            allObjectsButton.Initialize();
            allObjectsButton.Click += AllObjectButton_Click;

            untilDateButton = new ButtonViewController(Window.Browser, UNTIL_DATE_ID);
            untilDateButton.Initialize();
            untilDateButton.Click += UntilDateButton_Click;

            removeButton = new ButtonViewController(Window.Browser, REMOVE_ID);
            removeButton.Initialize();
            removeButton.Click += RemoveButton_Click;

            filterDrawingTypesButtonViewController = new FilterDrawingTypesButtonViewController(Window.Browser, DRAWING_TYPES_SELECTOR_ID)
            {
                OwnerPlugin = this
            };
            filterDrawingTypesButtonViewController.Initialize();
            filterDrawingTypesButtonViewController.AplyFiltration += AplyFiltration;
        }

        /// <summary>
        /// Does nothing beyond base.Populate when no Chart is passed, so the removal button is not
        /// populated and no rows are built.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            var chart = args?.GetParam("PARAMETER") as Chart;
            if (chart == null)
                return;

            removeButton.Populate();

            this.chart = chart;

            chart.Drawings.Added += ToolsCache_Update;
            chart.Drawings.Removed += ToolsCache_Update;
            chart.IndicatorsOverlaysChanged += Chart_IndicatorsOverlaysChanged;

            // Emptying groups_container first keeps repeated population from stacking group
            // templates. Each group is inserted hidden with a count of 0 and becomes visible only
            // if its Populate method finds items.
            ClearHtml();

            InsertGroupTemplate(drawingsGroupId, 0, DrawingsCollapserStateChanged);
            InsertGroupTemplate(indicatorsGroupId, 0, IndicatorCollapserStateChanged);
            InsertGroupTemplate(overlaysGroupId, 0, OverlayCollapserStateChanged);

            // The rows must exist before CheckIsEmptyState, which decides from the row lists
            // whether the toolbar or the empty-state block is shown.
            PopulateIndicators();
            PopulateDrawings();
            PopulateOverlays();

            CheckIsEmptyState();
        }

        /// <summary>
        /// Refreshes row texts and counts. The drawing count uses only visible rows, so it respects
        /// the active filter, while the indicator and overlay counts come straight from the chart
        /// and fall back to 0 when no chart is set.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            if (indicators != null)
            {
                foreach (var indicator in indicators)
                {
                    SetLocalizedText(indicator);
                }
            }

            if (overlays != null)
            {
                foreach (var overlay in overlays)
                {
                    SetLocalizedText(overlay);
                }
            }

            if (drawings != null)
            {
                foreach (var drawing in drawings)
                {
                    SetLocalizedText(drawing);
                }
            }

            UpdateCount(drawingsGroupId, GetVisibleDrawingControllers().Count);
            UpdateCount(overlaysGroupId, chart != null ? GetOverlays(chart).Count : 0);
            UpdateCount(indicatorsGroupId, chart != null ? GetIndicators(chart).Count : 0);

            filterDrawingTypesButtonViewController.UpdateFilterStatus();

            untilDateButton.Text = GetUntilDateButtonText();
            allObjectsButton.Text = loc._("All object");
            removeButton.Text = loc._("Remove");

            Window.Browser.UpdateHtml($"{ID_NOT_FOUND_BLOCK}_text", HtmlAction.SetInnerText, loc._("No objects on current chart yet"));

            UpdateTitle();
        }

        /// <summary>
        /// Unhooks the chart events so a disposed plugin gets no more rebuild calls, then disposes
        /// the removal button and every row controller before base.Dispose.
        /// </summary>
        public override void Dispose()
        {
            if (chart != null && chart.Drawings != null)
            {
                chart.Drawings.Added -= ToolsCache_Update;
                chart.Drawings.Removed -= ToolsCache_Update;
                chart.IndicatorsOverlaysChanged -= Chart_IndicatorsOverlaysChanged;
            }

            if (removeButton != null)
            {
                removeButton.Click -= RemoveButton_Click;
                removeButton.Dispose();
            }

            ClearDrawings();
            ClearIndicators();
            ClearOverlays();

            base.Dispose();
        }

        /// <summary>
        /// A drawing row stays visible only if its tool type is among the selected filter types and
        /// at least one of its points lies before untilDate. Rows whose Tag is not a ToolView with
        /// a cache tool keep their current visibility. The button text and the visible-row count
        /// are refreshed afterwards.
        /// </summary>
        private void AplyFiltration()
        {
            if (drawings == null)
                return;

            var selectedItems = filterDrawingTypesButtonViewController.Selected;

            foreach (var drawing in drawings)
            {
                if (drawing.Tag is ToolView toolView && toolView.dataCacheTool != null)
                    drawing.Visible = selectedItems.Contains(toolView.dataCacheTool.Type) && IsDrawingExistInTimePeriod(toolView);
            }

            untilDateButton.Text = GetUntilDateButtonText();

            UpdateCount(drawingsGroupId, GetVisibleDrawingControllers().Count);
        }

        /// <summary>
        /// Point element [0] holds a time in ticks, as Drawing_OnSearch's DateTime conversion
        /// shows, and the result is true if any point is earlier than the cutoff. Example: points
        /// at ticks 100 and 300 with a cutoff of 200 give true. With DateTime.MaxValue every point
        /// passes, and a tool with no points gives false.
        /// </summary>
        private bool IsDrawingExistInTimePeriod(ToolView toolView)
        {
            bool result = false;
            var pts = toolView.dataCacheTool.Points;
            for (int i = 0; i < pts.Length; i++)
                result |= pts[i][0] < untilDate.Ticks;

            return result;
        }

        #region menu clicks commands

        #region filtration

        /// <summary>
        /// Opens the date picker at the button's position, starting on today's date in the selected
        /// time zone. Its callback converts the chosen date back to UTC, stores it as the cutoff
        /// and reruns the filter.
        /// </summary>
        private void UntilDateButton_Click(object sender, EventArgs e)
        {
            PluginParameters parameters = new PluginParameters("POSITION", untilDateButton.Bounds.Location)
            .Add("PARAMETER", Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow.Date))
            .Add("UPDATE_ACTION", (Action<DateTime>)((date) => { untilDate = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(date); AplyFiltration(); }));

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() { Name = "DatePickerPopupPlugin", Parameters = parameters });
        }

        private void AllObjectButton_Click(object sender, EventArgs e)
        {
            ResetFiltrationConditions();
        }

        /// <summary>
        /// Clears both the date and the type filter and shows every drawing row. PopulateDrawings
        /// calls this on every rebuild, so any chart drawing change drops the active filters.
        /// </summary>
        private void ResetFiltrationConditions()
        {
            untilDate = DateTime.MaxValue;
            filterDrawingTypesButtonViewController.ClearFilter();

            if(drawings != null && drawings.Any())
                drawings.ForEach(c => c.Visible = true);

            UpdateCount(drawingsGroupId, GetVisibleDrawingControllers().Count);
        }

        /// <summary>
        /// Shows "Until &lt;date&gt;" only while a cutoff is set, and otherwise the default label.
        /// </summary>
        private string GetUntilDateButtonText()
        {
            return untilDate != DateTime.MaxValue ? $"{loc._("Until ")}{Core.Instance.TimeUtils.GetFormatedDate(untilDate)}" : loc._("Drawings Until");
        }

        #endregion

        #region drawings

        /// <summary>
        /// The foreach casts each element of AllTools to ToolView while copying it into a new list.
        /// </summary>
        private List<ToolView> GetDrawings(Chart chart)
        {
            List<ToolView> drawings = new List<ToolView>();
            foreach (ToolView item in chart.ToolsRenderer.AllTools)
            {
                drawings.Add(item);
            }
            return drawings;
        }

        private List<ItemViewController> GetVisibleDrawingControllers()
        {
            if (drawings != null)
                return drawings.Where(d => d.Visible).ToList();

            return new List<ItemViewController>();
        }

        /// <summary>
        /// Old rows and filters are cleared first, so the filter menu is refilled from the current
        /// tools only. With no tools the group stays hidden, since the group template or
        /// RemoveGroup left it so. The count uses the full tool count because the filter reset has
        /// just made every row visible.
        /// </summary>
        private void PopulateDrawings()
        {
            ClearDrawings();
            ResetFiltrationConditions();

            var drawings = GetDrawings(chart);
            if (drawings.Count > 0)
            {
                isDrawingsCollased = false;

                this.drawings = new List<ItemViewController>();

                for (int i = 0; i < drawings.Count; i++)
                {
                    AddDrawing(drawings[i], drawingIndex);
                    drawingIndex++;
                }

                SetGroupVisible(drawingsGroupId);
                UpdateCount(drawingsGroupId, drawings.Count);
            }
        }

        /// <summary>
        /// Builds the row id from the tool name with spaces turned into underscores and apostrophes
        /// removed, plus ":" and the index. For example, "Trend line's" at index 4 gives
        /// "Trend_lines:4". It adds to the drawings field, so PopulateDrawings must create that
        /// list first, and it registers the tool's type with the type filter.
        /// </summary>
        private void AddDrawing(ToolView toolView, int index)
        {
            string drawingId = new StringBuilder(toolView.dataCacheTool.Name).Replace(' ', '_').Replace("'", string.Empty).Append(':').Append(index).ToString();

            ItemViewController itemController = new ItemViewController(Window.Browser, drawingId, drawingsGroupId, chart)
            {
                AllowSearch = true,
                AllowChangeActiveState = true
            };
            itemController.Initialize();
            itemController.Tag = toolView;

            SetLocalizedText(itemController);

            itemController.IsActive = toolView.Visible;
            itemController.Color = toolView.dataCacheTool.Color;
            itemController.RemoveRequested += OnDrawingRemoveRequested;
            itemController.OnSearch += Drawing_OnSearch;
            itemController.OnActiveStateChanged += Drawing_OnVisibilityChanged;

            drawings.Add(itemController);

            filterDrawingTypesButtonViewController.AddItem(toolView.dataCacheTool.Type);
        }

        /// <summary>
        /// The handler receives the row's ToolView. The chart is first centred on the mean time of
        /// the points, so points at ticks 1000 and 3000 centre it on 2000. Then all hovered and
        /// selected tools are deselected and this tool is selected.
        /// </summary>
        private void Drawing_OnSearch(object obj)
        {
            if (!(obj is ToolView tool))
                return;

            double x = 0;
            for (int i = 0; i < tool.dataCacheTool.Points.Length; i++)
                x += tool.dataCacheTool.Points[i][0];
            x /= tool.dataCacheTool.Points.Length;

            chart.EnsureVisible(new DateTime((long)x, DateTimeKind.Utc), EnsureVisibleType.Middle);

            foreach (var t in chart.AllWindowsHoverAndSelectedTools)
                t.ResetSelection();

            tool.SelectTool();
            // Centres on the first point unless the first point, and for tools with a PointLevel
            // of at least 2 also the second point, meet the LeftRelativeBorder/RightRelativeBorder
            // test as written.
            if (!(chart.MainCashItemSeries.LeftRelativeBorder > tool.dataCacheTool.Points[0][0] &&
                  chart.MainCashItemSeries.RightRelativeBorder < tool.dataCacheTool.Points[0][0]) ||
                  (tool.dataCacheTool.PointLevel >= 2 && !(chart.MainCashItemSeries.LeftRelativeBorder > tool.dataCacheTool.Points[1][0] &&
                  chart.MainCashItemSeries.RightRelativeBorder < tool.dataCacheTool.Points[1][0])))
            {
                chart.EnsureVisible(new DateTime((long)tool.dataCacheTool.Points[0][0], DateTimeKind.Utc), EnsureVisibleType.Middle);
            }

            chart.RedrawBuffer();
        }

        /// <summary>
        /// The visibility toggle runs as a chart command, and the row's active state is then read
        /// back from the tool so it shows the real result instead of the click's intent.
        /// </summary>
        private void Drawing_OnVisibilityChanged(ItemViewController controller)
        {
            if (!(controller.Tag is ToolView tool))
                return;

            using (var command = new ChangeDrawingVisibilityChartCommand(tool))
            {
                chart.CommandProcessor.ExecuteCommand(command);

                controller.IsActive = tool.Visible;
            }
        }

        /// <summary>
        /// Only asks the chart to remove the tool. The rows are rebuilt solely by
        /// ToolsCache_Update, which is subscribed to Drawings.Added and Drawings.Removed.
        /// </summary>
        private void OnDrawingRemoveRequested(object obj)
        {
            if (!(obj is ItemViewController itemController) || !(itemController.Tag is ToolView toolView))
                return;

            chart.RequestDrawingRemoval(toolView.dataCacheTool);
        }

        /// <summary>
        /// The action is picked from the flag before the flag flips: when the flag is false the
        /// "open" state is hidden and the flag becomes true, so the next click shows it again.
        /// </summary>
        private void DrawingsCollapserStateChanged(object sender, object args)
        {
            Window.Browser.UpdateHtml(drawingsGroupId, isDrawingsCollased ? HtmlAction.Show : HtmlAction.Hide, "open");
            isDrawingsCollased = !isDrawingsCollased;
        }

        /// <summary>
        /// The event argument is not used, which lets the removal callbacks pass null. The group is
        /// emptied before it is rebuilt so old row elements do not stay next to new ones.
        /// </summary>
        private void ToolsCache_Update(DrawingEventArgs drawingEventArgs)
        {
            RemoveGroup(drawingsGroupId);
            PopulateDrawings();
            CheckIsEmptyState();
        }

        /// <summary>
        /// Rebuilding is left to the command's OnRemoved callback and does not follow
        /// ExecuteCommand directly.
        /// </summary>
        private void RemoveAllDrawings()
        {
            var commandProcessor = chart.CommandProcessor;

            var removeDrawingCommand = new RemoveAllDrawingsChartCommand(chart)
            {
                OnRemoved = () => ToolsCache_Update(null)
            };

            commandProcessor.ExecuteCommand(removeDrawingCommand);
        }

        /// <summary>
        /// Handlers are unhooked before each row is disposed so a disposed row cannot call back
        /// into the plugin. The filter menu items are cleared too, because AddDrawing adds a type
        /// again for each tool on the rebuild.
        /// </summary>
        private void ClearDrawings()
        {
            if (drawings != null)
            {
                foreach (var item in drawings)
                {
                    item.RemoveRequested -= OnDrawingRemoveRequested;
                    item.OnSearch -= Drawing_OnSearch;
                    item.OnActiveStateChanged -= Drawing_OnVisibilityChanged;
                    item.Dispose();
                }
                drawings.Clear();
                filterDrawingTypesButtonViewController.filterMenu.Items.Clear();
            }
        }

        #endregion

        #region indicators

        private List<ChartIndicatorRenderer> GetIndicators(Chart chart)
        {
            var indicators = new List<ChartIndicatorRenderer>();
            foreach (var item in chart.IndicatorRenderers)
            {
                indicators.Add(item);
            }
            return indicators;
        }

        /// <summary>
        /// Each row id joins the indicator name with a running counter. The text is set to
        /// ShortName before SetLocalizedText, which does not overwrite Text for indicators. The
        /// colour comes from the first line series, or Color.Empty when the indicator has none.
        /// </summary>
        private void PopulateIndicators()
        {
            ClearIndicators();

            var indicators = GetIndicators(chart);
            if (indicators.Count > 0)
            {
                isIndicatorsCollapsed = false;

                this.indicators = new List<ItemViewController>();

                for (int i = 0; i < indicators.Count; i++)
                {
                    var indicator = indicators[i];
                    string id = $"{indicator.Indicator.Name}:{indicatorCount}";

                    ItemViewController controller = new ItemViewController(Window.Browser, id, indicatorsGroupId, chart)
                    {
                        Tag = indicator,
                        AllowChangeActiveState = true
                    };
                    controller.Initialize();

                    controller.IsActive = indicator.Visible;
                    controller.Text = indicator.Indicator.ShortName;
                    SetLocalizedText(controller);
                    if (indicator.Indicator.LinesSeries.Any())
                    {
                        controller.Color = indicator.Indicator.LinesSeries[0].Color;
                    }
                    else
                    {
                        controller.Color = Color.Empty;
                    }
                    controller.RemoveRequested += OnIndicatorRemoveRequested;
                    controller.OnActiveStateChanged += Indicator_OnVisibileChanged;

                    this.indicators.Add(controller);

                    indicatorCount++;
                }

                SetGroupVisible(indicatorsGroupId);

                UpdateCount(indicatorsGroupId, indicators.Count);
            }
        }

        /// <summary>
        /// Fills texts by the type of the row's Tag and does nothing for a null Tag. An indicator
        /// shows the main label, or the sub label with its WindowsNumber when it draws in a
        /// separate window. An overlay always shows the main label.
        /// </summary>
        private void SetLocalizedText(ItemViewController controller)
        {
            if (controller.Tag == null)
                return;

            if (controller.Tag is ChartIndicatorRenderer indicator)
            {
                string windowName = !indicator.Indicator.SeparateWindow ? loc._(windowMain) : $"{loc._(windowSub)} {indicator.WindowsNumber}";

                controller.WindowText = windowName;
                controller.SetttingTooltip = loc._("Indicator settings");
                controller.RemoveTooltip = loc._("Remove");
            }
            else if (controller.Tag is ToolView tool)
            {
                // A WinNum at or past the end of chart.Windows counts as a sub window, and that
                // check runs first, so the array is indexed only when WinNum is in range. For
                // example, WinNum 1 on a non-main window gives the sub label followed by " 1".
                string windowName = tool.dataCacheTool.WinNum >= chart.Windows.Length || !chart.Windows[tool.dataCacheTool.WinNum].IsMainWindow ? $"{loc._(windowSub)} {tool.dataCacheTool.WinNum}" : loc._(windowMain);

                controller.WindowText = windowName;
                // The drawing's text prefers CustomName, then the custom text of an
                // IChartDrawingCustomText tool, and only then the tool Title passed through loc._.
                controller.Text = !string.IsNullOrEmpty(tool.dataCacheTool.CustomName) ? tool.dataCacheTool.CustomName :
                    tool.dataCacheTool is IChartDrawingCustomText instance && !string.IsNullOrEmpty(instance.CustomText) ?
                    instance.CustomText :
                    loc._(tool.Title);
                controller.SetttingTooltip = loc._("Drawing settings");
                controller.RemoveTooltip = loc._("Remove");
                controller.SearchTooltip = loc._("Show on chart");
            }
            else if (controller.Tag is ChartOverlay)
            {
                controller.WindowText = loc._(windowMain);
                controller.SetttingTooltip = loc._("Overlay settings");
                controller.RemoveTooltip = loc._("Remove");
            }
        }

        private void IndicatorCollapserStateChanged(object sender, object args)
        {
            Window.Browser.UpdateHtml(indicatorsGroupId, isIndicatorsCollapsed ? HtmlAction.Show : HtmlAction.Hide, "open");
            isIndicatorsCollapsed = !isIndicatorsCollapsed;
        }

        /// <summary>
        /// The removal command only changes the chart. The rows are rebuilt by
        /// Chart_IndicatorsOverlaysChanged, and CheckIsEmptyState here works from whatever lists
        /// exist at this point.
        /// </summary>
        private void OnIndicatorRemoveRequested(object obj)
        {
            if (!(obj is ItemViewController itemController) || !(itemController.Tag is ChartIndicatorRenderer indicator))
                return;

            var command = new RemoveIndicatorChartCommand(chart, indicator);
            chart.CommandProcessor.ExecuteCommand(command);

            CheckIsEmptyState();
        }

        /// <summary>
        /// Runs the same way as the drawing toggle: the command is executed, the indicator's
        /// Visible is read back into the row, and the command is disposed after that.
        /// </summary>
        private void Indicator_OnVisibileChanged(ItemViewController controller)
        {
            if (!(controller.Tag is ChartIndicatorRenderer indicator))
                return;

            using (var command = new ChangeIndicatorVisibilityChartCommand(indicator))
            {
                chart.CommandProcessor.ExecuteCommand(command);

                controller.IsActive = indicator.Visible;
            }
        }

        /// <summary>
        /// The loop works over a ToArray snapshot, so it is unaffected if
        /// Chart_IndicatorsOverlaysChanged clears and refills the list while the commands run. The
        /// rows are cleared at the end in any case.
        /// </summary>
        private void RemoveAllIndicators()
        {
            if (indicators != null)
            {
                foreach (var indicator in indicators.ToArray())
                {
                    chart.CommandProcessor.ExecuteCommand(new RemoveIndicatorChartCommand(chart, indicator.Tag as ChartIndicatorRenderer));
                }
            }

            ClearIndicators();
        }

        private void ClearIndicators()
        {
            if (indicators != null)
            {
                foreach (var item in indicators)
                {
                    item.RemoveRequested -= OnIndicatorRemoveRequested;
                    item.OnActiveStateChanged -= Indicator_OnVisibileChanged;
                    item.Dispose();
                }
                indicators.Clear();
            }
        }

        #endregion

        #region overlays

        private List<ChartOverlay> GetOverlays(Chart chart)
        {
            return chart.Overlays.ToList();
        }

        /// <summary>
        /// Each row id is the group id plus a running counter rather than the overlay name. The
        /// active state is read from a ChangeOverlayVisibilityChartCommand's IsActive without
        /// running the command, and the using block disposes it. The text is the symbol name and
        /// the colour comes from MarkerBrush.
        /// </summary>
        private void PopulateOverlays()
        {
            ClearOverlays();

            var overlays = GetOverlays(chart);
            if (overlays.Count > 0)
            {
                isOveralysCollapsed = false;

                this.overlays = new List<ItemViewController>();

                for (int i = 0; i < overlays.Count; i++)
                {
                    var overlay = overlays[i];
                    string id = $"{overlaysGroupId}:{overlayIndex}";

                    ItemViewController controller = new ItemViewController(Window.Browser, id, overlaysGroupId, chart)
                    {
                        Tag = overlay,
                        AllowChangeActiveState = true
                    };
                    controller.Initialize();
                    using (var command = new ChangeOverlayVisibilityChartCommand(overlay))
                    {
                        controller.IsActive = command.IsActive;
                        controller.Text = overlay.Symbol.Name;
                        SetLocalizedText(controller);
                        controller.RemoveRequested += OnOverlayRemoveRequested;
                        controller.OnActiveStateChanged += Overlay_OnActiveStateChanged;
                        controller.Color = overlay.MarkerBrush.Color;

                        this.overlays.Add(controller);
                    }

                    overlayIndex++;
                }

                SetGroupVisible(overlaysGroupId);

                UpdateCount(overlaysGroupId, overlays.Count);
            }
        }

        private void OverlayCollapserStateChanged(object sender, object args)
        {
            Window.Browser.UpdateHtml(overlaysGroupId, isOveralysCollapsed ? HtmlAction.Show : HtmlAction.Hide, "open");
            isOveralysCollapsed = !isOveralysCollapsed;
        }

        private void OnOverlayRemoveRequested(object obj)
        {
            if (!(obj is ItemViewController itemController) || !(itemController.Tag is ChartOverlay overlay))
                return;

            var command = new RemoveOverlayChartCommand(overlay);
            chart.CommandProcessor.ExecuteCommand(command);

            CheckIsEmptyState();
        }

        /// <summary>
        /// The first command is executed to toggle the overlay. A second, unexecuted command is
        /// created only to read IsActive for the row.
        /// </summary>
        private void Overlay_OnActiveStateChanged(ItemViewController controller)
        {
            if (!(controller.Tag is ChartOverlay overlay))
                return;

            chart.CommandProcessor.ExecuteCommand(new ChangeOverlayVisibilityChartCommand(overlay));

            using (var command = new ChangeOverlayVisibilityChartCommand(overlay))
            {
                controller.IsActive = command.IsActive;
            }
        }

        /// <summary>
        /// Removes overlays through a snapshot, as RemoveAllIndicators does, and then clears the
        /// rows directly.
        /// </summary>
        private void RemoveAllOverlays()
        {
            if (overlays != null)
            {
                foreach (var overlay in overlays.ToArray())
                {
                    chart.CommandProcessor.ExecuteCommand(new RemoveOverlayChartCommand(overlay.Tag as ChartOverlay));
                }
            }

            ClearOverlays();
        }

        private void ClearOverlays()
        {
            if (overlays != null)
            {
                foreach (var item in overlays)
                {
                    item.RemoveRequested -= OnOverlayRemoveRequested;
                    item.OnActiveStateChanged -= Overlay_OnActiveStateChanged;
                    item.Dispose();
                }
                overlays.Clear();
            }
        }

        #endregion

        #endregion

        #region constructor items templates

        private void ClearHtml()
        {
            Window.Browser.UpdateHtml("groups_container", HtmlAction.SetInnerText, string.Empty);
        }

        /// <summary>
        /// Inserts the group template under groupName, sets its label, applies the "open" and then
        /// the "none" state, so the group starts expanded but hidden, and wires the header click to
        /// the collapse handler. The label set here uses groupName as it is, and UpdateCount later
        /// replaces it.
        /// </summary>
        private void InsertGroupTemplate(string groupName, int itemsCount, JavaScriptHandler handler)
        {
            Window.Browser.InsertTemplate(GROUP_ID, groupName);
            Window.Browser.UpdateHtml($"{groupName}:label", HtmlAction.SetInnerText, $"{groupName} ({itemsCount})");
            Window.Browser.UpdateHtml(groupName, HtmlAction.Show, "open");
            Window.Browser.UpdateHtml(groupName, HtmlAction.Show, "none");
            Window.Browser.AddEventHandler($"{groupName}:header", "onclick", handler, true);
        }

        /// <summary>
        /// Hides the group and empties its ":childs" container. The row controllers themselves are
        /// disposed separately by the Clear methods.
        /// </summary>
        private void RemoveGroup(string groupId)
        {
            Window.Browser.UpdateHtml(groupId, HtmlAction.Show, "none");
            Window.Browser.UpdateHtml($"{groupId}:childs", HtmlAction.SetInnerText, string.Empty);
        }

        /// <summary>
        /// Removes the "none" state so a group that has items becomes visible.
        /// </summary>
        private void SetGroupVisible(string groupName)
        {
            Window.Browser.UpdateHtml(groupName, HtmlAction.Hide, "none");
        }

        #endregion

        /// <summary>
        /// The menu is built on every click so each item's Enabled flag reflects the current state.
        /// "Remove filtered" is enabled only while a cutoff date is set or at least one type filter
        /// item is checked. Every bulk removal asks for confirmation and runs only on Yes.
        /// </summary>
        private void RemoveButton_Click(object sender, EventArgs e)
        {
            ShowContextMenu(new NativeContextMenu()
            {
                Items = new List<NativeMenuItem>()
                {
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove filtered"),
                        Action =  (i) => RemoveFilteredDrawings(),
                        Enabled = untilDate != DateTime.MaxValue || filterDrawingTypesButtonViewController.filterMenu.Items.Any(i => i.IsChecked),
                    },
                    new NativeMenuSeparator(),
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove drawings"),
                        Action =  (i) => Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure you want to remove all drawings?"), (result) =>
                        {
                            if(result == MessageBoxResult.Yes)
                                RemoveAllDrawings();
                        }),
                        Enabled = HasDrawings
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove indicators"),
                        Action = (i) => Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure you want to remove all indicators?"), (result) =>
                        {
                            if(result == MessageBoxResult.Yes)
                                RemoveAllIndicators();
                        }),
                        Enabled = HasIndicators
                    },
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove overlays"),
                        Action =  (i) => Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure you want to remove all overlays?"), (result) =>
                        {
                            if(result == MessageBoxResult.Yes)
                            RemoveAllOverlays();
                        }),
                        Enabled = HasOverlays
                    },
                    new NativeMenuSeparator(),
                    new NativeMenuItem()
                    {
                        Text = loc._("Remove all"),
                        Action = (i) => Application.Instance.Notifications.ShowConfirmation(loc._("Are you sure you want to remove all chart objects?"), (result) =>
                        {
                            if(result == MessageBoxResult.Yes)
                                RemoveAllObjects();
                        }),
                        Enabled = HasObjects
                    }
                }
            });
        }

        /// <summary>
        /// Removes the drawings behind the currently visible rows, meaning those that pass the
        /// active filters, and rebuilds the group through OnRemoved once the command reports
        /// removal.
        /// </summary>
        private void RemoveFilteredDrawings()
        {
            if (drawings == null || drawings.Count == 0)
                return;

            var commandProcessor = chart.CommandProcessor;

            var removeDrawingsCommand = new RemoveMultipleDrawingsChartCommand(chart, 
                drawings.Where(d => d.Visible).Select(d => d.Tag as ToolView).ToArray())
            {
                OnRemoved = () => ToolsCache_Update(null)
            };

            commandProcessor.ExecuteCommand(removeDrawingsCommand);
        }

        /// <summary>
        /// Indicators and overlays clear their rows directly after their commands, while the
        /// drawings group is rebuilt by RemoveAllDrawings' OnRemoved callback.
        /// </summary>
        private void RemoveAllObjects()
        {
            RemoveAllIndicators();
            RemoveAllOverlays();
            RemoveAllDrawings();
        }

        /// <summary>
        /// Writes "&lt;group label&gt; (count)", where the group id is passed through loc._ to get
        /// the label.
        /// </summary>
        private void UpdateCount(string groupId, int count)
        {
            Window.Browser.UpdateHtml($"{groupId}:label", HtmlAction.SetInnerText, $"{loc._(groupId)} ({count})");
        }

        /// <summary>
        /// The toolbar controls are shown only when at least one group has rows. The not-found
        /// block gets the property value "true" exactly when the removal button is hidden, and
        /// "false" otherwise.
        /// </summary>
        private void CheckIsEmptyState()
        {
            allObjectsButton.Visible = HasObjects;
            untilDateButton.Visible = HasObjects;
            removeButton.Visible = HasObjects;
            filterDrawingTypesButtonViewController.Visible = HasObjects;

            Window.Browser.UpdateHtml(ID_NOT_FOUND_BLOCK, HtmlAction.SetProperty, removeButton.Visible ? "false" : "true");
        }

        /// <summary>
        /// Both groups are rebuilt on every change event, since the event does not say whether
        /// indicators or overlays changed.
        /// </summary>
        private void Chart_IndicatorsOverlaysChanged()
        {
            RemoveGroup(indicatorsGroupId);
            PopulateIndicators();
            RemoveGroup(overlaysGroupId);
            PopulateOverlays();
            CheckIsEmptyState();
        }
    }
}
