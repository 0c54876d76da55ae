/*
 * Keeps one view object per drawing of the chart's current symbol and draws them, routes mouse,
 * keyboard and context-menu input to them, and starts move, clone, remove and settings commands on
 * the chart's command processor. The tools list is rebuilt from the chart's drawing collection
 * when the symbol changes, and is kept in step by the collection's Added and Removed events. Mouse
 * handling runs in stages: hover detection sets HoverTool, mouse-down selects and activates a
 * tool, moves reposition every tool in MovingTools, and mouse-up or key-up ends the move. Tools
 * later in the list are drawn later and are searched first for hits, so they act as the topmost
 * ones.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public partial class ChartToolRenderer : ChartBaseRenderer, ICurrentSymbol, ISnapToCandle, ILifeless
{
	/// <summary>
	/// Read on each press or move to detect Shift (add to selection, clone drag, override a lock)
	/// and Alt (angle stepping).
	/// </summary>
	private IModifierKeys modifierKeys;

	private Symbol currentSymbol;

	public long chartID;

	private Chart chart;

	private bool useInAutoScale;

	private bool visible;

	/// <summary>
	/// When true, moves pass the main series to the tool and apply the series' relative or log
	/// converter to prices.
	/// </summary>
	protected bool SupportDataConverter;

	private IScreenPointsConverter screenPointsConverter;

	/// <summary>
	/// Owns drawing creation; presses in its active area are left to it, and its StayInDrawingMode
	/// keeps clone mode on.
	/// </summary>
	private ChartNewToolRenderer newToolRenderer;

	private ToolView hoverTool;

	private ToolView highlightedTool;

	public bool CloneMode;

	/// <summary>
	/// Order matters: drawing runs from index 0 upward, while hover and press hit-tests run from
	/// the end down.
	/// </summary>
	protected List<ToolView> tools = new List<ToolView>();

	/// <summary>
	/// Tools being dragged by mouse or keys; while non-empty, mouse moves reposition them instead
	/// of updating hover.
	/// </summary>
	private List<ToolView> movingTools = new List<ToolView>();

	protected bool UseAntialiasForDrawing = true;

	/// <summary>
	/// Point.Empty means no press is pending; the middle-button click test in ProcessMouseUp needs
	/// a stored press point.
	/// </summary>
	private Point mouseDownLocation = Point.Empty;

	private bool isAlive = true;

	public List<ToolView> AllTools
	{
		get
		{
			return tools;
		}
	}

	public virtual Symbol CurrentSymbol
	{
		get
		{
			return currentSymbol;
		}
		set
		{
			currentSymbol = value;
			RepopulateTools();
		}
	}

	public List<ToolView> MovingTools
	{
		get
		{
			return movingTools;
		}
		private set
		{
			movingTools = value;
		}
	}

	public Chart Chart
	{
		get
		{
			return chart;
		}
	}

	public override bool UseInAutoScale
	{
		get
		{
			return useInAutoScale;
		}
		set
		{
			useInAutoScale = value;
		}
	}

	public override bool Visible
	{
		get
		{
			// An empty list or a list whose tools are all hidden on this chart gives false, which
			// makes Draw and every mouse handler return early.
			return visible && tools.Any(IsVisibleOnChart);
		}
		set
		{
			visible = value;
			// Pushes the flag into each tool's per-chart visibility, keyed by this chart's ID, so
			// the getter's Any check follows it.
			tools.ForEach(delegate(ToolView a)
			{
				a.dataCacheTool.VisibilityConfig.SetVisibilityOnChart(chart.ChartID, value);
			});
		}
	}

	public virtual bool AllowTrackCursor
	{
		get
		{
			// Cursor tracking is turned off while the hovered tool, or the tool being created,
			// does not allow it.
			if (hoverTool != null && !hoverTool.AllowTrackCursor)
			{
				return false;
			}
			if (newToolRenderer != null && newToolRenderer.ToolView != null && !newToolRenderer.ToolView.AllowTrackCursor && newToolRenderer.NewToolStrategy_CurrentTool != null)
			{
				return false;
			}
			return true;
		}
	}

	public ToolView HoverTool
	{
		get
		{
			return hoverTool;
		}
		set
		{
			// The event fires only on a real change, so hovering the same tool again does not fire
			// ToolHovered again.
			if (hoverTool != value)
			{
				hoverTool = value;
				OnToolHovered();
			}
		}
	}

	public ToolView HightlightedTool
	{
		get
		{
			return highlightedTool;
		}
		set
		{
			highlightedTool = value;
		}
	}

	public event Action<ToolView> ToolHovered;

	protected void OnToolHovered()
	{
		Action<ToolView> handler = ToolHovered;
		if (handler != null)
		{
			handler(hoverTool);
		}
	}

	public List<ToolView> GetHoverAndSelectedToolsList()
	{
		List<ToolView> list = new List<ToolView>();
		for (int i = 0; i < tools.Count; i++)
		{
			ToolView val = tools[i];
			// Keeps any tool whose state is not NoSelected, so the count of this list decides
			// whether the context menu offers single-tool items.
			if (val != null && val.Selection.CurrentState != SelectionState.NoSelected)
			{
				list.Add(val);
			}
		}
		return list;
	}

	public List<ToolView> GetSelectedToolsList()
	{
		List<ToolView> list = new List<ToolView>();
		for (int i = 0; i < tools.Count; i++)
		{
			ToolView val = tools[i];
			// SkipTool is called with its time-frame check on and no window, so hidden tools and
			// tools not allowed for the current aggregation are left out.
			if (val != null && val.Selection.CurrentState == SelectionState.Selected && !SkipTool(val))
			{
				list.Add(val);
			}
		}
		return list;
	}

	public void SelectAllTools()
	{
		for (int i = 0; i < tools.Count; i++)
		{
			tools[i].Selection.CurrentState = SelectionState.Selected;
		}
	}

	public ChartToolRenderer(long chartID, Chart chart, object fApp, ChartNewToolRenderer newToolRenderer, IModifierKeys modifierKeys)
		: base()
	{
		SupportDataConverter = true;
		visible = true;
		this.chartID = chartID;
		this.chart = chart;
		this.modifierKeys = modifierKeys;
		this.newToolRenderer = newToolRenderer;
		// Sets screenPointsConverter with snapping off; MoveTools uses it on every ordinary move,
		// so it must exist before any input arrives.
		ApplyNewSnapMode(useSnap: false);
		Subscribe();
	}

	protected virtual void Subscribe()
	{
		chart.Drawings.Added += new Action<DrawingEventArgs>(ToolsCache_OnAddTool);
		chart.Drawings.Removed += new Action<DrawingEventArgs>(ToolsCache_OnRemoveTool);
	}

	protected virtual void Unsubscribe()
	{
		// Fresh delegates still remove the handlers, because delegate equality compares target and
		// method.
		chart.Drawings.Added -= new Action<DrawingEventArgs>(ToolsCache_OnAddTool);
		chart.Drawings.Removed -= new Action<DrawingEventArgs>(ToolsCache_OnRemoveTool);
	}

	protected virtual void ToolsCache_OnRemoveTool(DrawingEventArgs drawingEventArgs)
	{
		// Without a symbol the list holds no views, so there is nothing to find; removal goes
		// through HoverTool so ToolHovered fires with null.
		if (currentSymbol != null)
		{
			ToolView val = GetToolView((DataCacheTool)drawingEventArgs.Drawing);
			if (val != null)
			{
				tools.Remove(val);
				if (hoverTool == val)
				{
					HoverTool = null;
				}
				val.Dispose();
			}
		}
	}

	internal ToolView GetToolView(DataCacheTool dataCacheTool)
	{
		for (int i = 0; i < tools.Count; i++)
		{
			if (tools[i].dataCacheTool == dataCacheTool)
			{
				return tools[i];
			}
		}
		return null;
	}

	protected virtual void ToolsCache_OnAddTool(DrawingEventArgs drawingEventArgs)
	{
		if (currentSymbol == null)
		{
			return;
		}
		DataCacheTool val = drawingEventArgs.Drawing as DataCacheTool;
		// Only drawings whose symbol has the same name and connection as the current symbol get a
		// view; others belong to other symbols' charts.
		if (val != null && val.Symbol != null && val.Symbol.Name == currentSymbol.Name && val.Symbol.ConnectionId == currentSymbol.ConnectionId)
		{
			ToolView val2 = ToolView.CreateToolView(val, chartID, chart);
			if (val.CreationMode == DrawingCreationMode.Automatic)
			{
				bool flag = true;
				// An automatically created drawing is selected, and others are deselected, unless
				// it is static and not the tool the new-tool strategy is working on.
				if (val.Availability == DrawingAvailability.Static && chart.NewToolStrategy.CurrentTool != val)
				{
					flag = false;
				}
				if (flag)
				{
					val2.Selection.CurrentState = SelectionState.Selected;
					DeselectOtherTools(val2, false);
				}
			}
			tools.Add(val2);
			// The view has just been built from a finished drawing, so its creation phase ends
			// before OnFinishCreationTool runs.
			if (val2.MovementInfo != null)
			{
				val2.MovementInfo.IsCreating = false;
			}
			val2.OnFinishCreationTool();
		}
	}

	public virtual void RepopulateTools()
	{
		// Builds a new list and swaps it in at the end; views that CreateToolView cannot build are
		// left out.
		List<DataCacheTool> list = chart.Drawings.GetAll(currentSymbol).Cast<DataCacheTool>().ToList();
		List<ToolView> list2 = new List<ToolView>();
		for (int i = 0; i < list.Count; i++)
		{
			ToolView val = ToolView.CreateToolView(list[i], chartID, chart);
			if (val != null)
			{
				if (val.MovementInfo != null)
				{
					val.MovementInfo.IsCreating = false;
				}
				list2.Add(val);
			}
		}
		tools = list2;
	}

	public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
	{
		if (!Visible)
		{
			return;
		}
		ChartRendererDrawingAdvancedParams val = (ChartRendererDrawingAdvancedParams)advParams;
		_ = val.MainPriceRenderer.Series;
		if (UseAntialiasForDrawing)
		{
			gr.SmoothingMode = SmoothingMode.AntiAlias;
		}
		// Clipping to the window keeps tools from painting over neighbouring panes; clip and
		// smoothing are reset after the tools are drawn.
		gr.SetClip(window.ClientRectangle);
		try
		{
			DrawAllTools(gr, window, val);
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex, (string)null, LoggingLevel.Error, (string)null);
		}
		gr.ResetClip();
		if (UseAntialiasForDrawing)
		{
			gr.SmoothingMode = SmoothingMode.None;
		}
	}

	protected virtual void DrawAllTools(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams param)
	{
		// Without a pass marker in Tag, the call is treated as the background pass.
		ChartToolRendererDrawingType val = ChartToolRendererDrawingType.Background;
		if (param.Tag.ContainsKey(ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType))
		{
			val = (ChartToolRendererDrawingType)param.Tag[ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType];
		}
		ChartCashItemSeries mainCashItemSeries = param.EvnorixChart.MainCashItemSeries;
		for (int i = 0; i < tools.Count; i++)
		{
			try
			{
				ToolView val2 = tools[i];
				// Brings each tool's default aggregation in line with the chart's current one
				// before the time-frame checks in SkipTool.
				if (val2.dataCacheTool.TimeFrameConfig.DefaultAggregation == null || !chart.Model.Aggregation.Equals(val2.dataCacheTool.TimeFrameConfig.DefaultAggregation))
				{
					val2.dataCacheTool.TimeFrameConfig.DefaultAggregation = chart.Model.Aggregation;
				}
				if (SkipTool(val2, ignoreTimeFrameCheck: false, window))
				{
					continue;
				}
				// The main window is drawn in two passes, background and foreground, and each tool
				// is drawn only in the pass that matches its IsBackground flag; other windows draw
				// all tools in one call.
				if (window.IsMainWindow)
				{
					if (val2.dataCacheTool.IsBackground && val == ChartToolRendererDrawingType.Foreground)
					{
						continue;
					}
					if (!val2.dataCacheTool.IsBackground && val == ChartToolRendererDrawingType.Background)
					{
						continue;
					}
				}
				// Screen points are refreshed before every draw, so hit tests that read
				// screenPoints use the last drawn layout.
				val2.UpdateScreenPoints(window, mainCashItemSeries);
				val2.Draw(gr, window, param);
			}
			catch
			{
			}
		}
	}

	public virtual bool SkipTool(ToolView tool, bool ignoreTimeFrameCheck = false, IChartWindow window = null)
	{
		// Checks run in order: hidden, then not allowed for the chart's aggregation, then window.
		// A tool covering the entire chart area passes the window check in any window; otherwise
		// its WinNum must equal the window number.
		if (!tool.Visible)
		{
			return true;
		}
		if (!ignoreTimeFrameCheck && tool.dataCacheTool.TimeFrameConfig != null && !tool.dataCacheTool.TimeFrameConfig.IsAllowed(Chart.Model.Aggregation))
		{
			return true;
		}
		if (window != null)
		{
			IEntireChartArea val = tool.dataCacheTool as IEntireChartArea;
			if (val != null && val.IsEntireChartArea)
			{
				return false;
			}
		}
		if (window != null && window.WindowNumber != tool.dataCacheTool.WinNum)
		{
			return true;
		}
		return false;
	}

	public override void Dispose()
	{
		// Marked dead before anything is torn down, so callers checking IsAlive stop using it;
		// each tool's Dispose is guarded so one failure does not stop the rest.
		IsAlive = false;
		Unsubscribe();
		foreach (ToolView allTool in AllTools)
		{
			try
			{
				allTool.Dispose();
			}
			catch
			{
			}
		}
		chart = null;
		base.Dispose();
	}

	public override IList<SettingItem> Settings
	{
		get
		{
			IList<SettingItem> settings = base.Settings;
			// Stored as a hidden setting so the renderer's own visibility flag is saved and
			// restored with the chart.
			settings.Add(new SettingItemBoolean(StringResources.VisibleSettingName(), visible, 0)
			{
				VisibilityMode = VisibilityMode.Hidden
			});
			return settings;
		}
		set
		{
			base.Settings = value;
			SettingItem itemByName = value.GetItemByName(StringResources.VisibleSettingName());
			object obj = ((itemByName != null) ? itemByName.Value : null);
			// Applied only when the stored value is a bool; a missing item or another type leaves
			// the flag as it is.
			if (obj is bool flag)
			{
				visible = flag;
			}
		}
	}

	private bool IsNewToolRendererArea(IChartWindow window, Point location)
	{
		return newToolRenderer != null && newToolRenderer.IsToolActiveInWindow(window, location);
	}

	private bool IsNewToolRendererArea(ChartMouseNativeEventArgs e)
	{
		return IsNewToolRendererArea(e.Window, e.Location);
	}

	public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
	{
		try
		{
			if (!Visible || IsNewToolRendererArea(e))
			{
				return false;
			}
			int x = e.Location.X;
			int y = e.Location.Y;
			// While tools are moving, moves outside the window are ignored, so a drag cannot carry
			// points off the pane.
			if (MovingTools.Count > 0)
			{
				if (CheckValidRange(e, x, y))
				{
					MoveTools(e, x, y);
				}
			}
			else
			{
				ProcessHoverTool(e, x, y);
				// Dragging with the left button on an activated hovered tool starts a move
				// command, or a clone drag when Shift is held.
				if (e.Button == NativeMouseButtons.Left && HoverTool != null && HoverTool.IsActivated)
				{
					if (modifierKeys.ModifierKeys == NativeModifierKeys.Shift)
					{
						chart.CommandProcessor.ExecuteCommand(new DragCloneDrawingChartCommand(HoverTool.dataCacheTool.GetRelatedCollection(chart), this, HoverTool, e.Location));
					}
					else
					{
						chart.CommandProcessor.ExecuteCommand(new MovingDrawingsChartCommand(HoverTool.dataCacheTool.GetRelatedCollection(chart), this, HoverTool, true));
					}
				}
			}
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex, (string)null, LoggingLevel.Error, (string)null);
		}
		// Always false, so the event also reaches the other renderers.
		return false;
	}

	public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
	{
		try
		{
			if (!Visible || IsNewToolRendererArea(e))
			{
				return false;
			}
			if (e.Button == NativeMouseButtons.Left)
			{
				ProcessStopMoving();
				if (HoverTool != null)
				{
					HoverTool.ProcessDeactivate();
				}
			}
			else if (e.Button == NativeMouseButtons.Middle && !mouseDownLocation.IsEmpty)
			{
				if (Math.Abs(e.Location.X - mouseDownLocation.X) <= 5 && Math.Abs(e.Location.Y - mouseDownLocation.Y) <= 5)
				{
					List<ToolView> selectedToolsList = GetSelectedToolsList();
					if (HoverTool != null && selectedToolsList.Contains(HoverTool))
					{
						TradingPlatform.PresentationLayer.Plugins.Extensions.ChartExtensions.RequestDrawingRemoval(chart, HoverTool.dataCacheTool);
						return true;
					}
				}
			}
			mouseDownLocation = Point.Empty;
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex, (string)null, LoggingLevel.Error, (string)null);
		}
		return false;
	}

	public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
	{
		if (!Visible || IsNewToolRendererArea(e) || e.Window == null)
		{
			return false;
		}
		// Stored before the button filter, so a middle press is kept for the click test in
		// ProcessMouseUp even though it then returns.
		mouseDownLocation = e.Location;
		if (e.Button != NativeMouseButtons.Left && e.Button != NativeMouseButtons.Right)
		{
			return false;
		}
		try
		{
			int x = e.Location.X;
			int y = e.Location.Y;
			// Presses on the drawing settings toolbar are left to that toolbar.
			if (chart._chartDrawingSettingsToolbarRenderer != null && chart._chartDrawingSettingsToolbarRenderer.IsRendererArea(e.Location))
			{
				return false;
			}
			// In clone mode a press places a copy of the first selected tool at the click, and the
			// press is always consumed.
			if (CloneMode)
			{
				List<ToolView> toolsToClone = GetSelectedToolsList();
				if (toolsToClone.Count > 0)
				{
					CloneTool(toolsToClone[0], (ChartWindow)e.Window, e.Location.X, e.Location.Y);
				}
				if (newToolRenderer == null || !newToolRenderer.StayInDrawingMode)
				{
					CloneMode = false;
				}
				return true;
			}
			// Selection is updated first; selected tools are then tried for activation before all
			// tools, both topmost first.
			ProcessSelectionList(x, y, e.Window.ClientRectangle);
			List<ToolView> selectedToolsList = GetSelectedToolsList();
			for (int i = selectedToolsList.Count - 1; i >= 0; i--)
			{
				ToolView tool = selectedToolsList[i];
				if (SkipTool(tool, false, e.Window))
				{
					continue;
				}
				// A tool that activates here, and whose billet is not hit and that is not already
				// moving, takes the press. A locked tool does not take it without Shift, and the
				// search goes on to the next tool.
				if (tool.ProcessActivate(x, y, e.Window.ClientRectangle) && !tool.BilletIsSelectCheck(x, y) && MovingTools.All((ToolView a) => a != tool))
				{
					tool.HandleMouseDown(e);
					if (tool.Locked && modifierKeys.ModifierKeys != NativeModifierKeys.Shift)
					{
						continue;
					}
					return true;
				}
				// Click-selectable tools get the press even when they do not activate.
				if (tool is IClickSelectableTool clickSelectable && clickSelectable.IsSelectCheck(x, y, e.Window.ClientRectangle))
				{
					tool.HandleMouseDown(e);
				}
			}
			for (int j = tools.Count - 1; j >= 0; j--)
			{
				ToolView tool = tools[j];
				if (SkipTool(tool, false, e.Window))
				{
					continue;
				}
				if (tool.ProcessActivate(x, y, e.Window.ClientRectangle) && !tool.BilletIsSelectCheck(x, y) && MovingTools.All((ToolView a) => a != tool))
				{
					tool.HandleMouseDown(e);
					if (tool.Locked && modifierKeys.ModifierKeys != NativeModifierKeys.Shift)
					{
						continue;
					}
					return true;
				}
				if (tool is IClickSelectableTool clickSelectable && clickSelectable.IsSelectCheck(x, y, e.Window.ClientRectangle))
				{
					tool.HandleMouseDown(e);
				}
			}
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex, (string)null, LoggingLevel.Error, (string)null);
		}
		return false;
	}

	public override void ProcessMouseLeave(NativeMouseEventArgs e)
	{
	}

	public override void OnKeyDown(NativeKeyEventArgs e)
	{
		if (e.Handled)
		{
			return;
		}
		// Arrow keys move the first selected tool. A move command is started only if none is
		// running, so holding a key keeps one move going until OnKeyUp stops it.
		if (e.Key == NativeKey.Left || e.Key == NativeKey.Right || e.Key == NativeKey.Up || e.Key == NativeKey.Down)
		{
			List<ToolView> selectedToolsList = GetSelectedToolsList();
			ToolView tool = selectedToolsList?.FirstOrDefault();
			if (Visible && tool != null)
			{
				if (!MovingTools.Any())
				{
					chart.CommandProcessor.ExecuteCommand(new MovingDrawingsChartCommand(tool.dataCacheTool.GetRelatedCollection(chart), this, tool, true));
					tool.ProcessMoveStart();
				}
				MoveToolsByKey(e);
				e.Handled = true;
			}
		}
		base.OnKeyDown(e);
	}

	public override void OnKeyUp(NativeKeyEventArgs e)
	{
		if (e.Key == NativeKey.Left || e.Key == NativeKey.Right || e.Key == NativeKey.Up || e.Key == NativeKey.Down)
		{
			ProcessStopMoving();
			e.Handled = true;
		}
		base.OnKeyUp(e);
	}

	internal static bool IsInsideWindow(IChartWindow window, int x, int y)
	{
		if (window == null)
		{
			return false;
		}
		Rectangle rect = window.ClientRectangle;
		// The right and bottom edges are excluded: with X 0 and Width 100, x from 0 to 99 is
		// inside and 100 is not.
		return x >= rect.X && x < rect.X + rect.Width && y >= rect.Y && y < rect.Y + rect.Height;
	}

	protected bool CheckValidRange(ChartMouseNativeEventArgs e, int x, int y)
	{
		if (e == null)
		{
			return false;
		}
		IChartWindow window = e.Window;
		if (window == null)
		{
			return false;
		}
		return IsInsideWindow(window, x, y);
	}

	protected virtual void ProcessSelectionList(int x, int y, Rectangle screenRect)
	{
		bool addToSelection = modifierKeys.ModifierKeys == NativeModifierKeys.Shift;
		List<ToolView> selectedToolsList = GetSelectedToolsList();
		for (int i = 0; i < selectedToolsList.Count; i++)
		{
			ToolView val = selectedToolsList[i];
			// A press on, or on a point of, a tool that is already selected leaves the selection
			// as it is, so a drag can begin.
			if (val.IsSelectCheck(x, y, screenRect) || val.Selection.CurrentIndex != -1)
			{
				return;
			}
		}
		ToolView toolView = null;
		for (int num = tools.Count - 1; num >= 0; num--)
		{
			ToolView val2 = tools[num];
			if (!val2.IsSelectCheck(x, y, screenRect) && val2.Selection.CurrentIndex == -1)
			{
				continue;
			}
			toolView = val2;
			// With Shift, pressing a tool that is already selected turns it off; otherwise the
			// topmost tool hit becomes selected.
			if (val2.Selection.CurrentState == SelectionState.Selected & addToSelection)
			{
				val2.Selection.Clear();
				val2.ProcessMoveFinish();
				break;
			}
			val2.Selection.CurrentState = SelectionState.Selected;
			break;
		}
		DeselectOtherTools(toolView, addToSelection);
	}

	private void DeselectOtherTools(ToolView tool, bool addToSelection)
	{
		// With Shift and a tool hit, other selections stay. Otherwise every other selected tool is
		// cleared, and when no tool was hit (tool is null) all selections are cleared.
		if (tool != null && addToSelection)
		{
			return;
		}
		for (int i = 0; i < tools.Count; i++)
		{
			ToolView val = tools[i];
			if (val != tool && val.Selection.CurrentState == SelectionState.Selected)
			{
				val.Selection.Clear();
				val.ProcessMoveFinish();
			}
		}
	}

	protected void ProcessStopMoving()
	{
		if (!MovingTools.Any())
		{
			return;
		}
		for (int i = 0; i < MovingTools.Count; i++)
		{
			chart.CommandProcessor.ExecuteCommand(new MovingDrawingsChartCommand(MovingTools[i].dataCacheTool.GetRelatedCollection(chart), this, MovingTools[i], false));
		}
	}

	private void MoveTools(ChartMouseNativeEventArgs e, int x, int y)
	{
		for (int i = 0; i < MovingTools.Count; i++)
		{
			ToolView tool = MovingTools[i];
			if (tool.Locked)
			{
				continue;
			}
			Movement movement = tool.MovementInfo;
			double num = x;
			double num2 = y;
			// A tool starts moving only after the cursor passes its minimum distance, so a plain
			// click does not shift it.
			if (!movement.IsMoving && tool.CheckMinDistanceForStartMoving(x, y))
			{
				tool.ProcessMoveStart();
			}
			if (!movement.IsMoving)
			{
				continue;
			}
			// With Alt on a rotation-step drawing whose point is being dragged, the other of the
			// first two points is the anchor: index 0 uses point 1, any other index uses point 0.
			// Index 0 of a point is its X value and index 1 its price.
			if (tool.dataCacheTool is IRotationStepDrawing && movement.MovingPointIndex > -1 && modifierKeys.ModifierKeys == NativeModifierKeys.Alt)
			{
				double num3 = ((movement.MovingPointIndex == 0) ? tool.dataCacheTool.Points[1][0] : tool.dataCacheTool.Points[0][0]);
				double num4 = ((movement.MovingPointIndex == 0) ? tool.dataCacheTool.Points[1][1] : tool.dataCacheTool.Points[0][1]);
				ChartWindow obj = e.Window as ChartWindow;
				double screenX = obj.PointsConverter.GetScreenX(num3, (PointConverterSettings)null);
				double screenY = obj.PointsConverter.GetScreenY(num4);
				// The anchor price is converted the same way the series shows prices, so in
				// relative or log mode the anchor lands where it is drawn.
				if (SupportDataConverter && Chart != null)
				{
					ChartCashItemSeries mainCashItemSeries = Chart.MainCashItemSeries;
					if (mainCashItemSeries != null)
					{
						switch (mainCashItemSeries.settings.DataType)
						{
						case ChartCashItemSeriesDataType.Relative:
							screenY = obj.PointsConverter.GetScreenY(mainCashItemSeries.settings.relativeDataConverter.Calculate(num4));
							break;
						case ChartCashItemSeriesDataType.Log:
							screenY = obj.PointsConverter.GetScreenY(mainCashItemSeries.settings.logDataConverter.Calculate(num4));
							break;
						}
					}
				}
				PrepareScreenPointWithStepSize(screenX, screenY, ref num, ref num2);
			}
			else
			{
				// Ordinary moves go through the snap-mode converter chosen in ApplyNewSnapMode.
				screenPointsConverter.Convert(e.Window as ChartWindow, ref num, ref num2);
			}
			tool.ProcessNewPosition(e.Window as ChartWindow, num, num2, (SupportDataConverter && Chart != null) ? Chart.MainCashItemSeries : null);
			e.NeedRedraw = true;
		}
	}

	private void MoveToolsByKey(NativeKeyEventArgs e)
	{
		for (int i = 0; i < MovingTools.Count; i++)
		{
			ToolView tool = MovingTools[i];
			// Only whole-tool moves take keys; a tool dragged by one point (MovingPointIndex other
			// than -1) is passed over.
			if (tool.Locked || !tool.MovementInfo.IsMoving || tool.MovementInfo.MovingPointIndex != -1)
			{
				continue;
			}
			double num = 0.0;
			double num2 = 0.0;
			switch (e.Key)
			{
			case NativeKey.Left:
				num = -1.0;
				break;
			case NativeKey.Right:
				num = 1.0;
				break;
			case NativeKey.Up:
				// Up and Down shift every point's price by one tick: with a tick size of 0.25, a
				// price of 100 becomes 100.25 on Up.
				num2 = Chart.Model.Symbol.TickSize;
				break;
			case NativeKey.Down:
				num2 = -Chart.Model.Symbol.TickSize;
				break;
			}
			if (num != 0.0)
			{
				foreach (double[] point in tool.dataCacheTool.Points)
				{
					// Left and Right shift by one bar: each point's time is turned into a bar
					// index, moved by one, and turned back into a time with the main series.
					double barIndex = Chart.MainWindow.PointsConverter.GetBarIndex(point[0]);
					point[0] = Chart.MainCashItemSeries.FindTimeExactly(barIndex + num);
				}
			}
			if (num2 != 0.0)
			{
				foreach (double[] point2 in tool.dataCacheTool.Points)
				{
					point2[1] += num2;
				}
			}
			tool.dataCacheTool.OnUpdateTool();
			tool.dataCacheTool.OnMoveTool(tool.ChartID);
		}
		Chart.RedrawBuffer();
	}

	private static void PrepareScreenPointWithStepSize(double baseX, double baseY, ref double x, ref double y)
	{
		// Snaps the vector from the base point to the cursor to the nearest multiple of 45 degrees
		// and keeps its length. For a vector (10,3), atan(0.3) is about 0.29 rad; adding π/8 and
		// dividing by π/4 gives 0.87, which truncates to 0, so the result is (10.44, 0). For
		// (10,10), 1.5 truncates to 1 and gives π/4, so the result stays at (10,10).
		double num = x - baseX;
		double num2 = y - baseY;
		double num3 = 0.0;
		if (num > 0.0 && num2 >= 0.0)
		{
			num3 = Math.Atan(num2 / num);
		}
		else if (num > 0.0 && num2 < 0.0)
		{
			// Angles are kept in 0 to 2π, so a vector just below the positive x axis rounds to 2π,
			// which is the same direction as 0.
			num3 = Math.Atan(num2 / num) + Math.PI * 2.0;
		}
		else if (num < 0.0)
		{
			num3 = Math.Atan(num2 / num) + Math.PI;
		}
		else if (num == 0.0 && num2 > 0.0)
		{
			num3 = Math.PI / 2.0;
		}
		else if (num == 0.0 && num2 < 0.0)
		{
			num3 = Math.PI * 3.0 / 2.0;
		}
		double num4 = Math.PI / 4.0;
		double num5 = Math.PI / 8.0;
		num3 = (double)(int)((num3 + num5) / num4) * num4;
		double num6 = Math.Sqrt(Math.Pow(num, 2.0) + Math.Pow(num2, 2.0));
		num = num6 * Math.Cos(num3);
		num2 = num6 * Math.Sin(num3);
		x = num + baseX;
		y = num2 + baseY;
	}

	protected bool ProcessHoverTool(ChartMouseNativeEventArgs e, int x, int y)
	{
		bool result = false;
		for (int num = tools.Count - 1; num >= 0; num--)
		{
			ToolView val = tools[num];
			if (SkipTool(val, ignoreTimeFrameCheck: false, e.Window))
			{
				continue;
			}
			// A tool is hovered if the cursor hits it in the window, if it has a selected point,
			// or if its billet is hit; the first match from the top wins.
			if (!((e.Window != null && val.UpdateHover(x, y, e.Window.ClientRectangle) && val.IsSelectCheck(x, y, e.Window.ClientRectangle)) || val.Selection.CurrentIndex != -1 || val.BilletIsSelectCheck(x, y)))
			{
				continue;
			}
			result = true;
			if (HoverTool != null && e.Window != null && HoverTool != val)
			{
				// The old tool gets coordinates far outside any window, so it drops its hover
				// state.
				HoverTool.UpdateHover(-10000, -10000, e.Window.ClientRectangle);
			}
			HoverTool = val;
			UpdateHoverState(e, val, x, y);
			break;
		}
		if (!result)
		{
			UpdateHoverState(e, null, x, y);
			HoverTool = null;
		}
		return result;
	}

	private void UpdateHoverState(ChartMouseNativeEventArgs a, ToolView b, int c, int d)
	{
		// Picks the transition from the stored hoverTool and the new tool b: enter when there was
		// none, leave when there is none now, hover when both are the same, and leave then enter
		// when they differ.
		if (hoverTool == null && b == null)
		{
			return;
		}
		if (hoverTool == null && b != null)
		{
			b.OnMouseEnter(a);
			a.NeedRedraw = true;
		}
		else if (hoverTool != null && b == null)
		{
			hoverTool.OnMouseLeave(a);
			a.NeedRedraw = true;
		}
		else if (hoverTool == b)
		{
			b.OnMouseHover(a);
		}
		else
		{
			hoverTool.OnMouseLeave(a);
			b.OnMouseEnter(a);
			a.NeedRedraw = true;
		}
	}

	public override bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
	{
		// Returns true whenever a tool is hovered, even when the tool does not allow its settings
		// to open, so the double click does not go on to other handlers.
		if (!IsNewToolRendererArea(e))
		{
			bool result = false;
			if (HoverTool != null && chart != null && e.Window != null)
			{
				if (HoverTool.AllowProcessDoubleClick(e))
				{
					Chart.CommandProcessor.ExecuteCommand(new ShowSelectedDrawingSettingsChartCommand(Chart, HoverTool));
				}
				result = true;
			}
			return result;
		}
		return false;
	}

	public void SelectToolsByRect(Rectangle rect)
	{
		if (tools == null)
		{
			return;
		}
		foreach (ToolView tool in tools)
		{
			// Every tool's selection is cleared first, so only tools with a point inside the
			// rectangle end up selected.
			tool.Selection.Clear();
			int num = 0;
			while (num < tool.screenPoints.Length)
			{
				int[] array = tool.screenPoints[num];
				bool flag = false;
				switch (tool.dataCacheTool.SelectionMode)
				{
				case DrawingSelectionMode.All:
					flag = rect.Contains(array[0], array[1]);
					break;
				case DrawingSelectionMode.X:
					// In X mode only the horizontal position counts and the edges are excluded:
					// with Left 10 and Right 50, a point at x 30 selects the tool at any height,
					// but a point at x 50 does not.
					flag = rect.Left < array[0] && rect.Right > array[0];
					break;
				case DrawingSelectionMode.Y:
					flag = rect.Top < array[1] && rect.Bottom > array[1];
					break;
				}
				if (flag)
				{
					tool.Selection.CurrentState = SelectionState.Selected;
					break;
				}
				num++;
			}
		}
	}

	public override bool FindMinMax(out double min, out double max, ChartWindow window)
	{
		// When no tool is in this window, min stays at double.MaxValue and max at double.MinValue,
		// yet the method still returns true.
		min = double.MaxValue;
		max = double.MinValue;
		foreach (ToolView tool in tools)
		{
			if (tool != null && tool.dataCacheTool != null && tool.dataCacheTool.WinNum == window.WindowNumber)
			{
				ChartSeriesDataConverter activeConverter = Chart.cashItemSeriesSettings.ActiveConverter;
				for (int i = 0; i < tool.dataCacheTool.Points.Length; i++)
				{
					double num = tool.dataCacheTool.Points[i][1];
					if (activeConverter != null)
					{
						// Prices go through the active converter so the range matches the relative
						// or log scale the window shows.
						num = activeConverter.Calculate(num);
					}
					if (num > max)
					{
						max = num;
					}
					if (num < min)
					{
						min = num;
					}
				}
			}
		}
		return true;
	}

	public virtual void CloneTool(ToolView tool, ChartWindow ww, int x, int y)
	{
		DataCacheTool val = tool.dataCacheTool.Clone() as DataCacheTool;
		if (val == null)
		{
			return;
		}
		ChartCashItemSeriesSettings cashItemSeriesSettings = chart.cashItemSeriesSettings;
		// The offset takes the clone's first point to the click: a first point drawn at (200,150)
		// and a click at (250,120) give (50,-30), and every point is moved by that amount in
		// screen space.
		double num = (double)x - ww.PointsConverter.GetScreenX(val.Points[0][0], (PointConverterSettings)null);
		double num2 = (double)y - ww.PointsConverter.GetScreenY(val.Points[0][1]);
		double[][] points = val.Points;
		foreach (double[] array in points)
		{
			double num3 = ww.PointsConverter.GetDataX(ww.PointsConverter.GetScreenX(array[0], (PointConverterSettings)null) + num);
			double dataY = ww.PointsConverter.GetDataY(ww.PointsConverter.GetScreenY(array[1]) + num2);
			double num4 = num3;
			double num5 = 0.0;
			switch (cashItemSeriesSettings.DataType)
			{
			case ChartCashItemSeriesDataType.Absolute:
				num5 = dataY;
				break;
			// The screen-derived price is in the series' relative or log form, so it is converted
			// back before it is stored.
			case ChartCashItemSeriesDataType.Relative:
				num5 = cashItemSeriesSettings.relativeDataConverter.Revert(dataY);
				break;
			case ChartCashItemSeriesDataType.Log:
				num5 = cashItemSeriesSettings.logDataConverter.Revert(dataY);
				break;
			}
			array[0] = num4;
			array[1] = num5;
		}
		chart.CommandProcessor.ExecuteCommand(new AddDrawingChartCommand(val.GetRelatedCollection(chart), val));
	}

	public void TickAsync()
	{
		foreach (ToolView tool in tools)
		{
			tool.TickAsync();
		}
	}

	public void ChangeLockStateSelectedTools()
	{
		List<ToolView> list = new List<ToolView>();
		bool flag = false;
		for (int i = 0; i < tools.Count; i++)
		{
			ToolView val = tools[i];
			if (val != null && val.Selection.CurrentState == SelectionState.Selected)
			{
				list.Add(val);
				// If any selected tool is unlocked, all selected tools are locked; only when all
				// are already locked are they unlocked.
				if (!tools[i].Locked)
				{
					flag = true;
				}
			}
		}
		for (int j = 0; j < list.Count; j++)
		{
			list[j].dataCacheTool.State = (flag ? DrawingState.Locked : DrawingState.Normal);
		}
	}

	public void ChangeLockStateAllTools()
	{
		bool flag = false;
		for (int i = 0; i < tools.Count; i++)
		{
			// Same rule across all tools: one unlocked tool means all are locked, and otherwise
			// all are unlocked.
			if (tools[i] != null && !tools[i].Locked)
			{
				flag = true;
			}
		}
		for (int j = 0; j < tools.Count; j++)
		{
			tools[j].dataCacheTool.State = (flag ? DrawingState.Locked : DrawingState.Normal);
		}
	}

	public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
	{
		if (hoverTool == null)
		{
			return base.GetContextMenu(e, chart);
		}
		// Any drag in progress is ended before the menu opens.
		ProcessStopMoving();
		List<NativeMenuItem> list = new List<NativeMenuItem>();
		List<ToolView> hoverAndSelectedToolsList = GetHoverAndSelectedToolsList();
		NativeContextMenu val;
		// Settings and templates are offered only when exactly one tool is hovered or selected.
		if (hoverAndSelectedToolsList.Count == 1)
		{
			list.Add(ChartCommandExtensions.ToNativeMenuItem(new ShowSelectedDrawingSettingsChartCommand(Chart, hoverTool), Chart.CommandProcessor, NativeMenuClickType.Close, null));
			NativeMenuItem val2 = new NativeMenuItem
			{
				Text = loc._(StringResources.TemplatesMenuText(), (string)null, StringResources.LocalizationContext()),
				Items = new List<NativeMenuItem>
				{
					ChartCommandExtensions.ToNativeMenuItem(new SetAsDefaultChartCommand(hoverTool?.dataCacheTool), Chart.CommandProcessor, NativeMenuClickType.Close, null),
					new NativeMenuItem
					{
						Text = loc._(StringResources.SaveAsTemplateText(), (string)null, StringResources.LocalizationContext()),
						Tag = hoverTool,
						Action = delegate(NativeMenuItem n)
						{
							ToolView val3 = n.Tag as ToolView;
							if (val3 != null)
							{
								DrawingTemplates.Instance.SaveAsTemplate(val3.dataCacheTool);
							}
						}
					},
					new NativeMenuSeparator()
				}
			};
			DrawingTemplate[] array = DrawingTemplates.Instance.GetTemplates(hoverTool.dataCacheTool.Type);
			for (int i = 0; i < array.Length; i++)
			{
				// The template is held in a new local on each pass of the loop, so each menu
				// action refers to its own template.
				DrawingTemplate template = array[i];
				val2.Items.Add(new NativeMenuItem
				{
					Text = template.Name,
					Items = new List<NativeMenuItem>
					{
						new NativeMenuItem
						{
							Text = loc._(StringResources.ApplyTemplateText(), (string)null, StringResources.LocalizationContext()),
							Tag = hoverTool,
							Action = delegate(NativeMenuItem b)
							{
								ToolView val3 = b.Tag as ToolView;
								if (val3 != null)
								{
									DrawingTemplates.Instance.ApplyTemplate((IChartObjectTemplate)template, (ICustomizable)val3.dataCacheTool, this.chart);
								}
							}
						},
						new NativeMenuItem
						{
							Text = loc._(StringResources.RenameTemplateText(), (string)null, StringResources.LocalizationContext()),
							Action = delegate
							{
								((IDrawingTemplates)DrawingTemplates.Instance).RenameTemplate((IChartObjectTemplate)template);
							}
						},
						new NativeMenuItem
						{
							Text = loc._(StringResources.DeleteTemplateText(), (string)null, StringResources.LocalizationContext()),
							Action = delegate
							{
								((IDrawingTemplates)DrawingTemplates.Instance).DeleteTemplate((IChartObjectTemplate)template);
							}
						}
					}
				});
			}
			list.Add(val2);
		}
		list.Add(ChartCommandExtensions.ToNativeMenuItem(new RemoveSelectedDrawingsChartCommand(Chart), Chart.CommandProcessor, NativeMenuClickType.Close, null));
		list.Add(new NativeMenuSeparator());
		list.Add(ChartCommandExtensions.ToNativeMenuItem(new CopyDrawingsChartCommand(Chart, CopyDrawingsScope.Selected), Chart.CommandProcessor, NativeMenuClickType.Close, null));
		list.Add(ChartCommandExtensions.ToNativeMenuItem(new CopyDrawingsChartCommand(Chart, CopyDrawingsScope.All), Chart.CommandProcessor, NativeMenuClickType.Close, null));
		list.Add(new NativeMenuSeparator());
		list.Add(ChartCommandExtensions.ToNativeMenuItem(new LockSelectedDrawingsChartCommand(Chart), Chart.CommandProcessor, NativeMenuClickType.Close, null));
		list.Add(ChartCommandExtensions.ToNativeMenuItem(new ChangeDrawingVisibilityChartCommand(HoverTool), Chart.CommandProcessor, NativeMenuClickType.Close, null));
		// The Dynamic and Static availability options are added only when at least one hovered or
		// selected tool can change its availability.
		if (hoverAndSelectedToolsList.Count > 0 && hoverAndSelectedToolsList.Any((ToolView a) => a.dataCacheTool.CanChangeAvailability))
		{
			list.Add(new NativeMenuItem
			{
				Text = loc.key(StringResources.AvailabilityMenuKey()),
				Items = new List<NativeMenuItem>
				{
					ChartCommandExtensions.ToNativeMenuItem(new SetDrawingsAvailabilityChartCommand(Chart, DrawingAvailability.Dynamic), Chart.CommandProcessor, NativeMenuClickType.Close, null),
					ChartCommandExtensions.ToNativeMenuItem(new SetDrawingsAvailabilityChartCommand(Chart, DrawingAvailability.Static), Chart.CommandProcessor, NativeMenuClickType.Close, null)
				}
			});
		}
		val = new NativeContextMenu(Array.Empty<NativeMenuItem>())
		{
			Items = list
		};
		if (hoverAndSelectedToolsList.Count == 1)
		{
			// A single tool may extend or replace the menu built so far.
			val = hoverTool.BuildContextMenu(val);
		}
		return val;
	}

	public override void Localize()
	{
		base.Localize();
		if (tools == null)
		{
			return;
		}
		foreach (ToolView tool in tools)
		{
			tool.Localize();
		}
	}

	public override void ThemeChanged(bool applyToTable)
	{
		base.ThemeChanged(applyToTable);
		tools.ForEach(delegate(ToolView a)
		{
			a.OnThemeChanged();
		});
	}

	public virtual void ApplyNewSnapMode(bool useSnap)
	{
		// True gives a converter that snaps moved points and false gives one that does not;
		// MoveTools reads it on every ordinary move.
		screenPointsConverter = ScreenPointsConverterFactory.GetScreenPointsConverter(useSnap);
	}

	internal override NativeCursors GetCursor(ChartMouseNativeEventArgs e)
	{
		// Without valid chart data no cursor is given, even when a tool is hovered.
		if (!Chart.HasCorrectData)
		{
			return NativeCursors.None;
		}
		if (HoverTool != null)
		{
			return HoverTool.GetCursor(e);
		}
		return NativeCursors.None;
	}

	public bool IsAlive
	{
		get
		{
			return isAlive;
		}
		private set
		{
			isAlive = value;
		}
	}

	private bool IsVisibleOnChart(ToolView tool)
	{
		// Reads the tool's visibility for this chart's ID; the Visible setter writes to the same
		// per-chart entry.
		return tool.dataCacheTool.VisibilityConfig.IsAllowed(chart.ChartID);
	}
}
