/*
 * Draws a chart into a buffered background image and routes native mouse and keyboard input to an
 * ordered list of window containers. For each frame, DrawBitmap either shows the no-data screen or
 * recalculates min/max, lets every container draw, and then runs the main-thread renderers of
 * visible windows. Each native mouse handler first calls ImproveArgs to refresh the shared hover
 * state and raises the matching public event. Only if no subscriber sets Handled does it call a
 * Process* method, which asks the containers in list order until one returns true. Redraws are
 * requested by setting bg.IsDirty, and Render hands out the buffer's current image.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class ChartBase : BackgroundRenderer, ILocalizable
	{
		private readonly INativeWindow nativeWindow;
		private Font font;
		/// <summary>
		/// List order matters: containers draw in this order, and the first container that reports
		/// an event as handled stops the others from seeing it.
		/// </summary>
		public List<ChartWindowsContainerBase> WindowsContainers;
		/// <summary>
		/// When true, DrawBitmap skips all content drawing; the no-data screen is still drawn,
		/// because HasCorrectData is checked first.
		/// </summary>
		public bool DisablePainting;
		/// <summary>
		/// Set by OnResize from Bounds.
		/// </summary>
		protected int w;
		protected int h;
		/// <summary>
		/// Fallback returned by GetContextMenu when no container supplies a menu; if it is null, a
		/// right click shows nothing.
		/// </summary>
		public NativeContextMenu contextMenu;
		/// <summary>
		/// HoverWindow, CursorPosition and the three hover values are rewritten by ImproveArgs on
		/// every mouse event, so they describe the most recent event.
		/// </summary>
		public ChartWindow HoverWindow;
		public Point CursorPosition;
		public double HoverWindowYValue;
		public double HoverWindowXValue;
		public double HoverBarIndexValue;
		/// <summary>
		/// Holds the last text chosen by UpdateTooltip; null means no tooltip.
		/// </summary>
		protected string Tooltip;
		private ChartWindow mainWindow;
		/// <summary>
		/// Set on mouse enter and cleared on leave; while false, GetHoverWindow returns null, so
		/// events carry no hover window.
		/// </summary>
		public bool MouseIn;

		public IModifierKeys ModifierKeys
		{
			get
			{
				// The native control itself supplies the modifier-key state.
				return NativeControl;
			}
		}
		public virtual Font Font
		{
			get
			{
				return font;
			}
			set
			{
				font = value;
			}
		}

		/// <summary>
		/// Called once from the constructor, so every native mouse event reaches the handlers
		/// below.
		/// </summary>
		private void SubscribeNativeEvents(IRenderingNativeControl control)
		{
			control.MouseDownNative += OnNativeMouseDown;
			control.MouseMoveNative += OnNativeMouseMove;
			control.MouseUpNative += OnNativeMouseUp;
			control.MouseWheelNative += OnNativeMouseWheel;
			control.MouseClickNative += OnNativeMouseClick;
			control.MouseEnterNative += OnNativeMouseEnter;
			control.MouseLeaveNative += OnNativeMouseLeave;
		}

		public override nint Render()
		{
			return bg.CurrentImage;
		}
		/// <summary>
		/// Overrides that return false make DrawBitmap show the no-data message, make
		/// GetHoverWindow return null and make main-thread drawing do nothing.
		/// </summary>
		public virtual bool HasCorrectData
		{
			get
			{
				return true;
			}
		}
		/// <summary>Main window.</summary>
		public ChartWindow MainWindow
		{
			get
			{
				return mainWindow;
			}
			protected set
			{
				mainWindow = value;
			}
		}
		/// <summary>
		/// Default texts passed to DrawNoData; they are public fields, so callers can replace them.
		/// </summary>
		public string NoDataMessage = g.qf.냼나();
		public string NoDataDescription = g.qf.냋낻();

		/// <summary>Creates a chart for the given native window.</summary>
		public ChartBase(INativeWindow window) : base(window, BufferedGraphicRequiredThreadType.ChartsThread)
		{
			SubscribeNativeEvents(NativeControl);

			WindowsContainers = new List<ChartWindowsContainerBase>();

			Font = Resources.Fonts.TableDefault;
		}
		/// <summary>
		/// Each container is disposed before the list is cleared; any exception is logged so
		/// base.Dispose still runs.
		/// </summary>
		public override void Dispose()
		{
			try
			{
				for (int no = 0; no < WindowsContainers.Count; no++)
				{
					WindowsContainers[no].Dispose();
				}
				WindowsContainers.Clear();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
			base.Dispose();
		}
		/// <summary>Occurs when the drawing area size changes.</summary>
		public virtual void LayoutWindowsContainers()
		{
			for (int no = 0; no < WindowsContainers.Count; no++)
			{
				WindowsContainers[no].LayoutWindows();
			}
			bg.IsDirty = true;
		}
		/// Calculate min and max
		public virtual void CalculateMinMax()
		{
			for (int no = 0; no < WindowsContainers.Count; no++)
			{
				WindowsContainers[no].CalculateMinMax();
			}
		}
		protected override void DrawBitmap(Graphics gr)
		{
			if (!HasCorrectData)
			{
				DrawNoData(gr);
				return;
			}
			if (DisablePainting)
			{
				return;
			}
			// Min/max is recalculated on every frame before drawing, so scales follow the current
			// data.
			CalculateMinMax();
			// Computed once and shared by all containers in this pass; the base version returns
			// null.
			object obj = GetAdvancedParamsForRenderer(gr);
			for (int no = 0; no < WindowsContainers.Count; no++)
			{
				WindowsContainers[no].Draw(gr, obj);
			}
			// Runs after the containers, so main-thread renderers paint on top of container
			// output.
			OnMainThreadDrawing(gr);
		}
		protected virtual void DrawNoData(Graphics gr)
		{
			DrawNoData(gr, NoDataMessage, NoDataDescription);
		}
		protected virtual object GetAdvancedParamsForRenderer(Graphics gr)
		{
			return null;
		}
		/// <summary>
		/// Only windows whose Visible is true are drawn. An exception is logged and swallowed: it
		/// ends this pass for the remaining renderers but does not reach DrawBitmap.
		/// </summary>
		protected virtual void OnMainThreadDrawing(Graphics gr)
		{
			try
			{
				if (!HasCorrectData)
				{
					return;
				}
				object obj = GetAdvancedParamsForRenderer(gr);
				for (int no = 0; no < WindowsContainers.Count; no++)
				{
					for (int no2 = 0; no2 < WindowsContainers[no].Windows.Count; no2++)
					{
						if (WindowsContainers[no].Windows[no2].Visible)
						{
							foreach (ChartBaseRenderer mainThreadRenderer in WindowsContainers[no].Windows[no2].MainThreadRenderers)
							{
								mainThreadRenderer.Draw(gr, WindowsContainers[no].Windows[no2], WindowsContainers[no], obj);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}
		public override void OnResize()
		{
			w = Bounds.Width;
			h = Bounds.Height;
			// A zero or negative size, e.g. a minimized window, skips layout and buffer resizing;
			// base.OnResize still runs in every case.
			if (w > 0 && h > 0)
			{
				LayoutWindowsContainers();
				bg.Resize(w, h);
				bg.IsDirty = true;
			}
			base.OnResize();
		}
		/// <summary>Marks the buffer for redrawing.</summary>
		public void RedrawBuffer()
		{
			bg.IsDirty = true;
		}

		public event EventHandler<ChartMouseNativeEventArgs> MouseDown;
		public event EventHandler<ChartMouseNativeEventArgs> MouseUp;
		public event EventHandler<ChartMouseNativeEventArgs> MouseClick;
		public event EventHandler<ChartMouseNativeEventArgs> MouseMove;
		public event EventHandler<ChartMouseNativeEventArgs> MouseWheel;
		public event EventHandler<ChartMouseNativeEventArgs> MouseEnter;
		public event EventHandler<ChartMouseNativeEventArgs> MouseLeave;


		#region Native control event handlers.

		private void OnNativeMouseDown(NativeMouseEventArgs a)
		{
			// A press with Clicks above 1 is treated as a double click. No MouseDown event is
			// raised, and this branch sits outside the try, so its exceptions are not logged here.
			if (a.Clicks > 1)
			{
				ChartMouseNativeEventArgs chartMouseNativeEventArgs = ImproveArgs(a);
				ProcessMouseDoubleClick(chartMouseNativeEventArgs);
				bg.IsDirty = chartMouseNativeEventArgs.NeedRedraw;
				return;
			}
			try
			{
				ChartMouseNativeEventArgs chartMouseNativeEventArgs2 = ImproveArgs(a);
				RaiseMouseDown(chartMouseNativeEventArgs2);
				// A subscriber that sets Handled suppresses default processing, and the buffer is
				// then redrawn only if it set NeedRedraw; unhandled presses always redraw.
				if (((NativeMouseEventArgs)chartMouseNativeEventArgs2).Handled)
				{
					bg.IsDirty = chartMouseNativeEventArgs2.NeedRedraw;
					return;
				}
				ProcessMouseDown(chartMouseNativeEventArgs2);
				bg.IsDirty = true;
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		private void OnNativeMouseUp(NativeMouseEventArgs a)
		{
			try
			{
				// A right-button release is first offered to CancelAction; if that returns true,
				// no event is raised and nothing is redrawn. The base CancelAction always returns
				// false.
				if (a.Button == NativeMouseButtons.Right && CancelAction(CancelReason.MouseRightButtonClick))
				{
					return;
				}
				ChartMouseNativeEventArgs chartMouseNativeEventArgs = ImproveArgs(a);
				RaiseMouseUp(chartMouseNativeEventArgs);
				if (((NativeMouseEventArgs)chartMouseNativeEventArgs).Handled)
				{
					bg.IsDirty = chartMouseNativeEventArgs.NeedRedraw;
					return;
				}
				ProcessMouseUp(chartMouseNativeEventArgs);
				bg.IsDirty = true;
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		private void OnNativeMouseClick(NativeMouseEventArgs a)
		{
			try
			{
				ChartMouseNativeEventArgs chartMouseNativeEventArgs = ImproveArgs(a);
				RaiseMouseClick(chartMouseNativeEventArgs);
				if (((NativeMouseEventArgs)chartMouseNativeEventArgs).Handled)
				{
					bg.IsDirty = chartMouseNativeEventArgs.NeedRedraw;
				}
				else
				{
					// A menu is shown only when no container handled the click, the button is
					// right and NeedDisplayContextMenu agrees. The click point is converted to
					// screen coordinates for positioning.
					if (!ProcessMouseClick(chartMouseNativeEventArgs) && a.Button == NativeMouseButtons.Right && NeedDisplayContextMenu(a))
					{
						NativeContextMenu nativeContextMenu = GetContextMenu(a, this);
						if (nativeContextMenu != null)
						{
							nativeContextMenu.Position = NativeControl.PointToScreen(a.X, a.Y);
							CallContextMenuReady(nativeContextMenu);
						}
					}
					bg.IsDirty = true;
				}
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		protected virtual bool NeedDisplayContextMenu(NativeMouseEventArgs e){
			return true;
		}

		private void OnNativeMouseMove(NativeMouseEventArgs a)
		{
			try
			{
				ChartMouseNativeEventArgs chartMouseNativeEventArgs = ImproveArgs(a);
				RaiseMouseMove(chartMouseNativeEventArgs);
				if (!((NativeMouseEventArgs)chartMouseNativeEventArgs).Handled)
				{
					ProcessMouseMove(chartMouseNativeEventArgs);
				}
				// Unlike the other handlers, a move redraws only when NeedRedraw asks for it, even
				// when it is not handled, so plain cursor motion does not force a repaint.
				bg.IsDirty = chartMouseNativeEventArgs.NeedRedraw;
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		private void OnNativeMouseWheel(NativeMouseEventArgs a)
		{
			try
			{
				ChartMouseNativeEventArgs chartMouseNativeEventArgs = ImproveArgs(a);
				RaiseMouseWheel(chartMouseNativeEventArgs);
				if (((NativeMouseEventArgs)chartMouseNativeEventArgs).Handled)
				{
					bg.IsDirty = chartMouseNativeEventArgs.NeedRedraw;
					return;
				}
				// Receives the raw native args rather than the improved ones.
				ProcessMouseWheel(a);
				RedrawBuffer();
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		private void OnNativeMouseEnter(NativeMouseEventArgs a)
		{
			try
			{
				// Must be set before ImproveArgs, because GetHoverWindow returns null while
				// MouseIn is false.
				MouseIn = true;
				ChartMouseNativeEventArgs chartMouseNativeEventArgs = ImproveArgs(a);
				RaiseMouseEnter(chartMouseNativeEventArgs);
				if (((NativeMouseEventArgs)chartMouseNativeEventArgs).Handled)
				{
					bg.IsDirty = chartMouseNativeEventArgs.NeedRedraw;
					return;
				}
				ProcessMouseEnter(a);
				bg.IsDirty = true;
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		private void OnNativeMouseLeave(NativeMouseEventArgs a)
		{
			try
			{
				// Runs before ImproveArgs, so the leave event carries no hover window and a zero
				// hover Y value.
				OnMouseLeaveActions();
				ChartMouseNativeEventArgs chartMouseNativeEventArgs = ImproveArgs(a);
				RaiseMouseLeave(chartMouseNativeEventArgs);
				if (((NativeMouseEventArgs)chartMouseNativeEventArgs).Handled)
				{
					bg.IsDirty = chartMouseNativeEventArgs.NeedRedraw;
					return;
				}
				ProcessMouseLeave(a);
				bg.IsDirty = true;
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		private void RaiseMouseDown(ChartMouseNativeEventArgs a)
		{
			MouseDown?.Invoke(this, a);
		}

		private void RaiseMouseUp(ChartMouseNativeEventArgs a)
		{
			MouseUp?.Invoke(this, a);
		}

		private void RaiseMouseClick(ChartMouseNativeEventArgs a)
		{
			MouseClick?.Invoke(this, a);
		}

		private void RaiseMouseMove(ChartMouseNativeEventArgs a)
		{
			MouseMove?.Invoke(this, a);
		}

		private void RaiseMouseWheel(ChartMouseNativeEventArgs a)
		{
			MouseWheel?.Invoke(this, a);
		}

		private void RaiseMouseEnter(ChartMouseNativeEventArgs a)
		{
			MouseEnter?.Invoke(this, a);
		}

		private void RaiseMouseLeave(ChartMouseNativeEventArgs a)
		{
			MouseLeave?.Invoke(this, a);
		}
		#endregion
		/// <summary>Create additional information about the mouse</summary>
		public ChartMouseNativeEventArgs ImproveArgs(NativeMouseEventArgs e)
		{
			CursorPosition = e.Location;
			HoverWindow = GetHoverWindow(e.Location);
			if (HoverWindow != null)
			{
				HoverWindowXValue = HoverWindow.PointsConverter.GetDataX(CursorPosition.X);
				HoverWindowYValue = HoverWindow.PointsConverter.GetDataY(CursorPosition.Y);
				HoverBarIndexValue = HoverWindow.PointsConverter.GetBarIndexByScreenX(CursorPosition.X);
			}
			else
			{
				HoverWindowYValue = 0.0;
				HoverWindowXValue = 0.0;
				HoverBarIndexValue = -1.0;
			}
			return new ChartMouseNativeEventArgs(this as IChart, HoverWindow, e);
		}
		/// <summary>
		/// Only HoverWindow, CursorPosition, the Y value and MouseIn are reset; the X value and bar
		/// index keep their last values.
		/// </summary>
		protected void OnMouseLeaveActions()
		{
			HoverWindow = null;
			CursorPosition = Point.Empty;
			HoverWindowYValue = 0.0;
			MouseIn = false;
		}
		/// <summary>Invoked when the cursor is being dragged.</summary>
		public virtual bool ProcessChartDragging(ChartMouseNativeEventArgs e)
		{
			bool result = false;
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				result = WindowsContainers[i].ProcessChartDragging(e);
				if (result)
				{
					return result;
				}
			}
			return result;
		}
		public virtual bool ProcessMouseMove(ChartMouseNativeEventArgs e)
		{
			try
			{
				bool result = false;
				for (int i = 0; i < WindowsContainers.Count; i++)
				{
					result = WindowsContainers[i].ProcessMouseMove(e);
					if (result)
					{
						return result;
					}
				}
				return result;
			}
			finally
			{
				UpdateCursor(e);
				UpdateTooltip(e);
			}
		}
		public virtual bool ProcessMouseDown(ChartMouseNativeEventArgs e)
		{
			bool result = false;
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				result = WindowsContainers[i].ProcessMouseDown(e);
				if (result)
				{
					return result;
				}
			}
			return result;
		}
		/// <summary>
		/// Cursor and tooltip are refreshed only when a container handles the release.
		/// </summary>
		public virtual bool ProcessMouseUp(ChartMouseNativeEventArgs e)
		{
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				if (WindowsContainers[i].ProcessMouseUp(e))
				{
					UpdateCursor(e);
					UpdateTooltip(e);
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Every container is notified, even if an earlier one reacts. The null arguments then
		/// recompute the cursor from the cleared position and clear Tooltip.
		/// </summary>
		public virtual void ProcessMouseLeave(NativeMouseEventArgs e)
		{
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				WindowsContainers[i].ProcessMouseLeave(e);
			}
			UpdateCursor(null);
			UpdateTooltip(null);
		}
		public virtual void ProcessMouseEnter(NativeMouseEventArgs e)
		{
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				WindowsContainers[i].ProcessMouseEnter(e);
			}
		}
		public virtual bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e){
			bool result = false;
			for (int i = 0; i < WindowsContainers.Count; i++){
				result = WindowsContainers[i].ProcessMouseDoubleClick(e);
				if (result){
					return result;
				}
			}
			return result;
		}
		public virtual bool ProcessMouseClick(ChartMouseNativeEventArgs e)
		{
			bool result = false;
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				result = WindowsContainers[i].ProcessMouseClick(e);
				if (result)
				{
					return result;
				}
			}
			return result;
		}
		public virtual bool ProcessMouseWheel(NativeMouseEventArgs e)
		{
			bool result = false;
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				result = WindowsContainers[i].ProcessMouseWheel(e);
				if (result)
				{
					return result;
				}
			}
			return result;
		}
		/// <summary>
		/// Every key event goes to all containers, and the cursor is then recomputed at the last
		/// cursor position, so it can follow changed key state.
		/// </summary>
		public virtual void ProcessKeyDown(NativeKeyEventArgs e){
			for (int i = 0; i < WindowsContainers.Count; i++){
				WindowsContainers[i].OnKeyDown(e);
			}
			UpdateCursor(null);
		}
		public virtual void ProcessKeyUp(NativeKeyEventArgs e){
			for (int i = 0; i < WindowsContainers.Count; i++){
				WindowsContainers[i].OnKeyUp(e);
			}
			UpdateCursor(null);
		}
		public virtual bool CancelAction(CancelReason reason){
			return false;
		}
		/// <summary>
		/// Containers rebuild their theme-dependent state before the buffer is marked dirty.
		/// </summary>
		public override void OnThemeChanged(){
			base.OnThemeChanged();
			for (int i = 0; i < WindowsContainers.Count; i++){
				WindowsContainers[i].ThemeChanged(true);
			}
			NoDataGlyph = g.qf.냬냶();
			bg.IsDirty = true;
		}
		public virtual void Localize(){
			for (int i = 0; i < WindowsContainers.Count; i++){
				WindowsContainers[i].Localize();
			}
		}
		/// <summary>Create a context menu for this chart</summary>
		public virtual NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				NativeContextMenu nativeContextMenu = WindowsContainers[i].GetContextMenu(e, chart);
				if (nativeContextMenu != null)
				{
					return nativeContextMenu;
				}
			}
			return contextMenu;
		}
		/// <summary>Updates the cursor state.</summary>
		public virtual void UpdateCursor(ChartMouseNativeEventArgs e = null)
		{
			if (e is null)
			{
				e = ImproveArgs(new NativeMouseEventArgs(NativeMouseButtons.None, 0, CursorPosition.X, CursorPosition.Y, 0));
			}
			NativeCursors cursor = NativeCursors.None;
			try
			{
				cursor = GetCursor(e);
			}
			finally
			{
				if (NativeControl.CursorNative != cursor && cursor != NativeCursors.None || NativeControl.CursorNative != NativeCursors.None && cursor == NativeCursors.None)
				{
					bg.IsDirty = true;
					NativeControl.CursorNative = cursor;
				}
			}
		}
		/// <summary>Obtain the cursor for the mouse's current position.</summary>
		public virtual NativeCursors GetCursor(ChartMouseNativeEventArgs e)
		{
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				NativeCursors cursor = WindowsContainers[i].GetCursor(e);
				if (cursor != NativeCursors.None)
				{
					return cursor;
				}
			}
			return NativeCursors.None;
		}
		/// <summary>
		/// Update tooltip
		/// </summary>
		public virtual void UpdateTooltip(ChartMouseNativeEventArgs e = null)
		{
			string text = null;
			try
			{
				if (e is not null)
				{
					for (int i = 0; i < WindowsContainers.Count; i++)
					{
						for (int j = 0; j < WindowsContainers[i].Windows.Count; j++)
						{
							text = WindowsContainers[i].GetTooltip(e);
							if (text != null)
							{
								return;
							}
						}
					}
				}
			}
			finally
			{
				if (Tooltip != text)
				{
					Tooltip = text;
				}
			}
		}
		/// <summary>Getting the pane on which the mouse is located</summary>
		public ChartWindow GetHoverWindow(Point pt)
		{
			if (!HasCorrectData)
			{
				return null;
			}
			if (!MouseIn)
			{
				return null;
			}
			for (int i = 0; i < WindowsContainers.Count; i++)
			{
				for (int j = 0; j < WindowsContainers[i].Windows.Count; j++)
				{
					if (WindowsContainers[i].Windows[j].Rectangle.Contains(pt))
					{
						return WindowsContainers[i].Windows[j];
					}
				}
			}
			return null;
		}
		/// <summary>Get a window by coordinates on the canvas</summary>
		public ChartWindow GetWindowByPoint(Point pt){
			if (WindowsContainers == null){
				return null;
			}
			foreach (ChartWindowsContainerBase windowsContainer in WindowsContainers){
				if (windowsContainer.Windows != null){
					foreach (ChartWindow window in windowsContainer.Windows){
						if (window.ClientRectangle.Contains(pt)){
							return window;
						}
					}
				}
			}
			return null;
		}
		/// <summary>Get the layout information on layout of price scale</summary>
		public virtual ChartPriceScaleLayoutInfo GetChartPriceScaleLayoutInfo(Graphics gr)
		{
			return null;
		}
	}
}
