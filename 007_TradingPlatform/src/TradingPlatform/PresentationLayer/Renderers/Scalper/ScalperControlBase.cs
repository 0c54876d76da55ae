/*
 * Provides the base for ladder-style trading components: it owns a data model, an ordered list of
 * renderers and a buffered bitmap, and it routes native mouse and key events to the renderers in
 * list order. Input handlers and symbol events mostly set needUpdateLevel2 or mark the buffer
 * dirty. A long-running background loop started by Initialize calls InstanceOnTimer1BackgrEvent,
 * which recalculates the model when flagged, applies scroll modes and ages the auto-scroll
 * counter. DrawBitmap paints the background stripes and each renderer under the model's lock, and
 * Render hands out the current image. Subclasses supply the model, renderers and layout through
 * the virtual hooks, and Dispose detaches events and stops the loop.
 */
using Additional;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationTools;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.LatencyViewRenderer;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using ColorEventArgs = TradingPlatform.PresentationLayer.Renderers.Scalper.Model.ColorEventArgs;
using Math = System.Math;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper
{
    /// <summary>
    /// LadderView type component base class. All LadderView type components
    /// can be inherited from this base class.
    /// </summary>
    public abstract class ScalperControlBase : BackgroundRenderer, ICustomizable, IThemeChangeable
    {
        /// <summary>
        /// Autoscroll delay.
        /// </summary>
        protected const int AUTOSCROLL_DELAY = 30;
        /// <summary>
        /// Scalper renderers collection.
        /// </summary>
        protected readonly List<ScalperRendererBase> Renderers;
        /// <summary>
        /// General settings.
        /// </summary>
        protected readonly ScalperGeneralSettings GeneralSettings;

        /// <summary>
        /// Cached from Bounds in OnResize; Width exposes it.
        /// </summary>
        private int componentWidth;
        /// <summary>
        /// Cached from Bounds in OnResize; here it is only used to skip resizing the buffer when
        /// the control has no area.
        /// </summary>
        private int componentHeight;
        /// <summary>
        /// Counts background passes since the last scroll: -1 means idle, and wheel, key and
        /// scroll-mode handling set it to 0. InstanceOnTimer1BackgrEvent increments it on each pass
        /// and returns it to -1 once it exceeds AutoScrollDelay.
        /// </summary>
        private protected int autoScrollCounter;
        /// <summary>
        /// Cancels the background loop started in Initialize; Dispose cancels and releases it.
        /// </summary>
        private CancellationTokenSource cts = new CancellationTokenSource();
        /// <summary>
        /// Flag indicates that the component should be redrawn.
        /// </summary>
        protected bool needUpdateLevel2;
        /// <summary>
        /// Last known mouse location.
        /// </summary>
        protected Point lastMouseLocation;
        /// <summary>
        /// Data model.
        /// </summary>
        protected Level2ModelBase model;
        /// <summary>
        /// Window where component is used.
        /// </summary>
        protected readonly INativeWindow Window;
        /// <summary>
        /// Trade controller.
        /// </summary>
        protected IGetOrderParameters visualTradingController;
        /// <summary>
        /// Top margin value.
        /// </summary>
        public int topMargin;
        /// <summary>
        /// Occurs when context menu request, can be used to replace the option of ladder.
        /// Make sure to cast menu item as NativeMenuItem.
        /// For Process callback method, you need to call the method
        /// ShowContextMenu again, and set this event to null, to
        /// allow native item click.
        /// </summary>
        public Func<ScalperMouseNativeEventArgs, IEnumerable<NativeMenuItem>> ContextMenuRequested;

        /// <summary> 
        /// Gets current mode  
        /// </summary> 
        public abstract PositionInfoDisplayMode PositionInfoDisplayMode { get; }

        /// <summary>
        /// Width.
        /// </summary>
        public int Width
        {
            get
            {
                return this.componentWidth;
            }
        }

        /// <summary>
        /// Top margin.
        /// </summary>
        public int TopMargin
        {
            get
            {
                return topMargin;
            }
            set
            {
                // The margin changes where renderers are placed, so the layout is redone at once.
                topMargin = value;
                LayoutRenderers();
            }
        }

        /// <summary>
        /// Symbol.
        /// </summary>
        public virtual Symbol Symbol
        {
            set
            {
                // Without a model there is nowhere to store the symbol, so the assignment is
                // ignored.
                if (model == null)
                    return;

                // Handlers come off the old symbol before the swap, so its quotes stop flagging
                // updates; UnsubscribeSymbol skips a null old symbol.
                UnsubscribeSymbol(model.Symbol);
                model.Symbol = value;
                // Queued animations belong to the previous symbol and are dropped.
                model.animationQueue.Clear();
                SubscribeSymbol(model.Symbol);
                // ResetScale recalculates items at once for the new symbol; the flag set
                // afterwards still schedules one more recalculation on the background loop.
                ResetScale();

                needUpdateLevel2 = true;
            }
        }

        /// <summary>
        /// Account.
        /// </summary>
        public virtual Account Account
        {
            get
            {
                return model.Account;
            }
            set
            {
                if (model != null)
                    model.Account = value;
            }
        }

        private bool abbreviateVolumes = false;
        public virtual bool AbbreviateVolumes
        {
            get => this.abbreviateVolumes;
            set => this.abbreviateVolumes = value;
        }

        /// <summary>
        /// Should be passed to renderers to avoid any services in renderers/buttons
        /// </summary>
        public bool IsTradingAllowed => model.IsTradingAllowed;
        /// <summary>
        /// Capability to lock click-trade
        /// </summary>
        public bool IsMouseTradingLocked
        {
            // Reports false rather than throwing while no model exists.
            get => model?.IsMouseTradingLocked == true;
            set
            {
                // The assignment is ignored while no model exists.
                if (model == null)
                {
                    return;
                }

                model.IsMouseTradingLocked = value;
            }
        }

        /// <summary>
        /// Subscribe to this event when you need to know if mouse trading lock was changed
        /// </summary>
        public event Action IsMouseTradingLockedChanged
        {
            add
            {
                // The handler is attached directly to the model's event, so model must be set
                // before subscribing or unsubscribing.
                model.IsMouseTradingLockedChanged += value;
            }
            remove
            {
                model.IsMouseTradingLockedChanged -= value;
            }
        }
        /// <summary>
        /// Capability to lock keyboard-trade
        /// </summary>
        public bool IsKeyBoardTradingActive
        {
            // Reports false when there is no model.
            get => model?.IsKeyBoardTradingActive == true;
            set
            {
                if (model == null)
                {
                    return;
                }

                model.IsKeyBoardTradingActive = value;
            }
        }

        /// <summary>
        /// Subscribe to this event when you need to know if keyboard trade state was changed 
        /// </summary>
        public event Action IsKeyBoardTradingActiveChanged
        {
            add
            {
                // Forwarded to the model like IsMouseTradingLockedChanged, with the same
                // requirement that model is set.
                model.IsKeyBoardTradingActiveChanged += value;
            }
            remove
            {
                model.IsKeyBoardTradingActiveChanged -= value;
            }
        }

        /// <summary>
        /// Auto scroll after this time/tick delay
        /// </summary>
        protected virtual int AutoScrollDelay => AUTOSCROLL_DELAY;

        /// <summary>
        /// The location recorded by the last OnMouseMove; UpdateCursor asks the renderers about
        /// this same point.
        /// </summary>
        public Point CurCursorLocation
        {
            get { return this.lastMouseLocation; }
        }

        /// <summary>
        /// The general settings' main text font, which also sets row height in OnThemeChanged and
        /// in the Settings setter.
        /// </summary>
        public Font DefaultFont
        {
            get
            {
                return this.GeneralSettings.MainTextFont;
            }
        }


        /// <summary>
        /// LadderView type component base constructor.
        /// </summary>
        /// <param name="window">Screen HWND where component will be used.</param>
        /// <param name="visualTradingController">Trade controller.</param>
        /// <param name="formattedValueProvider">Formatted value provider.</param>
        public ScalperControlBase(INativeWindow window, IGetOrderParameters visualTradingController, IFormattedValueProvider formattedValueProvider) : base(window, BufferedGraphicRequiredThreadType.SeparateThreadIfAvailable)
        {
            // Native mouse events are wrapped in ScalperMouseNativeEventArgs by the private
            // handlers and routed through the On* methods; Dispose removes exactly these
            // subscriptions.
            this.NativeControl.MouseDownNative += this.NativeControlOnMouseDownNative;
            this.NativeControl.MouseMoveNative += this.Native_MouseMove;
            this.NativeControl.MouseUpNative += this.NativeControlOnMouseUpNative;
            this.NativeControl.MouseWheelNative += this.NativeControlOnMouseWheelNative;
            this.NativeControl.MouseClickNative += this.NativeControlOnMouseClickNative;
            this.NativeControl.MouseEnterNative += this.NativeControlOnMouseEnterNative;
            this.NativeControl.MouseLeaveNative += this.NativeControlOnMouseLeaveNative;

            // Empty until InitRenderers fills it. Its order decides drawing order and which
            // renderer gets first say over input.
            this.Renderers = new List<ScalperRendererBase>();

            // The formatted value provider is kept in the general settings rather than on the
            // control.
            this.GeneralSettings = new ScalperGeneralSettings();
            this.GeneralSettings.FormattedValueProvider = formattedValueProvider;

            Window = window;
            this.visualTradingController = visualTradingController;

            // Auto-scroll starts idle.
            this.autoScrollCounter = -1;
        }

        /// <summary>
        /// Properly initializes component.
        /// </summary>
        public void Initialize()
        {
            // InitDataModel runs first, so an override of InitRenderers sees whatever model it
            // assigned.
            InitDataModel();
            InitRenderers();

            var token = this.cts.Token;
            // A long-running loop on the default scheduler, apart from the calling thread, that
            // repeats InstanceOnTimer1BackgrEvent until the token is cancelled.
            _ = Task.Factory.StartNew(() =>
            {
                while (!token.IsCancellationRequested)
                {
                    this.InstanceOnTimer1BackgrEvent();

                    // Checked again after the update, so a cancellation during it does not wait
                    // out a delay.
                    if (token.IsCancellationRequested)
                    {
                        break; // from while
                    }

                    // With a RedrawDelayMs of zero or less there is no pause between passes.
                    // Otherwise the pause is at least 10 ms, so 5 gives 10 and 50 gives 50. A
                    // cancellation during the wait throws out of Wait, which ends the loop.
                    if (this.GeneralSettings.RedrawDelayMs > 0)
                    {
                        Task.Delay(Math.Max(10, this.GeneralSettings.RedrawDelayMs), token).Wait(token);
                    }
                }
            }, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        /// <summary>
        /// Populates the structures that will be used when rendering the component.
        /// </summary>
        public virtual void Populate()
        {
            // Here Populate only re-sorts columns; derived classes can add more.
            UpdateColumnSorting();
        }

        /// <summary>
        /// Should be overriden.
        /// </summary>
        protected virtual void InitDataModel()
        {
        }

        /// <summary>
        /// Should be overriden.
        /// </summary>
        protected virtual void InitRenderers()
        {
        }

        /// <summary>
        /// Lays out renderers. Should be called when any renderer size changed.
        /// </summary>
        protected virtual void LayoutRenderers()
        {
        }

        /// <summary>
        /// Re-sorts the table on mouse click.
        /// </summary>
        protected virtual void UpdateColumnSorting()
        {
        }

        /// <summary>
        /// Theme changed event.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // GeneralSettings is refreshed first, so the row height and the renderers below read
            // its updated font.
            this.GeneralSettings.ThemeChanged(false);

            // Row height is the font height rounded up plus 7 pixels; a 13.2 px font gives 14 + 7
            // = 21.
            this.model.Tick_HeightPixel = (int)Math.Ceiling(this.GeneralSettings.MainTextFont.GetHeight()) + 7;

            foreach (var renderer in this.Renderers)
            {
                // A failing renderer is logged and skipped, so the others still receive the theme
                // change.
                try
                {
                    renderer.OnThemeChanged();
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        /// <summary>
        /// Localize event.
        /// </summary>
        public virtual void Localize()
        {
            foreach (var renderer in this.Renderers)
            {
                // A localization error in one renderer is logged without stopping the rest.
                try
                {
                    renderer.Localize();
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        /// <summary>
        /// Clear buffered graphics so on next draw the graphics from scratch.
        /// </summary>
        public void RedrawBuffer()
        {
            // Setting IsDirty makes the next draw repaint the bitmap from scratch; the guard lets
            // this be called while bg is null.
            if (this.bg != null)
            {
                this.bg.IsDirty = true;
            }
        }

        /// <summary>
        /// Draws all renderers on it.
        /// </summary>
        /// <param name="gr">LadderWindow background bitmap graphics object.</param>
        protected override void DrawBitmap(Graphics gr)
        {
            // Without a model or data, only the background and the localized no-data text are
            // drawn, and no renderer runs.
            if (this.model == null || this.model.HasNoData)
            {
                gr.Clear(this.GeneralSettings.BackgroundColor.Color);
                this.DrawNoData(gr, loc._(Strings.NoDataSingular), loc._(Strings.NoDataPlural));
                return;
            }

            // Drawing holds the model's ObjectSynchronizer, so code that locks the same object
            // cannot change the model while renderers read it.
            lock (this.model.ObjectSynchronizer)
            {
                gr.Clear(this.GeneralSettings.BackgroundColor.Color);

                // Stripes every other row. The row count is model height over row height, and each
                // stripe skips one row: a height of 210 and rows of 21 fill rows 0, 2, 4, 6 and 8.
                if (this.GeneralSettings.UseAlternativeColoring)
                {
                    var rect = this.model.ScalperRectangle;
                    rect.Height = this.model.Tick_HeightPixel;

                    var alternative = this.model.Height / this.model.Tick_HeightPixel;
                    for (var i = 0; i < alternative; i += 2)
                    {
                        gr.FillRectangle(this.GeneralSettings.AlternativeBackgroundColor.Brush, rect);
                        rect.Y += this.model.Tick_HeightPixel * 2;
                    }
                }

                // Renderers draw in list order, so later ones paint over earlier ones; a failure
                // is logged and the next renderer still draws.
                foreach (var scalperRenderer in this.Renderers)
                {
                    try
                    {
                        scalperRenderer.Draw(gr);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }
            }

            // The scroll animation runs after the lock is released.
            this.AnimateScrolling();
        }

        /// <summary>
        /// Animates the component scrolling.
        /// </summary>
        protected virtual void AnimateScrolling()
        {
        }

        /// <summary>
        /// Updates component trading enability states.
        /// </summary>
        public virtual void UpdateTradingEnability()
        {
        }

        /// <summary>
        /// Component resized event.
        /// </summary>
        public override void OnResize()
        {
            base.OnResize();

            try
            {
                // Size is cached before the zero check, so Width reports the real bounds even when
                // one dimension is zero.
                this.componentWidth = this.Bounds.Width;
                this.componentHeight = this.Bounds.Height;

                // A zero-sized control keeps its old buffer, but layout and the recalculation flag
                // are still applied.
                if (this.componentWidth > 0 && this.componentHeight > 0)
                {
                    this.bg.Resize(this.componentWidth, this.componentHeight);
                    this.bg.IsDirty = true;
                }

                this.LayoutRenderers();

                // The model is flagged for recalculation on the next background pass.
                this.needUpdateLevel2 = true;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Updates the cursor.
        /// </summary>
        protected void UpdateCursor()
        {
            // The first renderer that returns a cursor other than None decides the cursor; if all
            // return None, the default cursor is set.
            foreach (var scalperRenderer in this.Renderers)
            {
                var cursor = scalperRenderer.GetCursor(this.lastMouseLocation);

                if (cursor == NativeCursors.None) // renderer doesn't want to process cursor
                {
                    continue;
                }

                // An unchanged cursor is not reassigned.
                if (this.NativeControl.CursorNative == cursor) // cursor should stay the same
                {
                    return;
                }

                this.NativeControl.CursorNative = cursor;
                return;
            }

            this.NativeControl.CursorNative = NativeCursors.Default;
        }
        /// <summary>
        /// Is executed when the mouse wheel is scrolled over control.
        /// </summary>
        /// <param name="e">Event object</param>
        protected void OnMouseWheel(ScalperMouseNativeEventArgs e)
        {
            this.ProcessMouseWheel(e);
        }

        /// <summary>
        /// Is executed when the mouse pointer is moved over control.
        /// </summary>
        /// <param name="e">Event object</param>
        protected void OnMouseMove(ScalperMouseNativeEventArgs e)
        {
            // Stored before the renderers run, so UpdateCursor and CurCursorLocation see the new
            // position.
            this.lastMouseLocation = e.Location;

            this.ProcessMouseMove(e);
            this.UpdateCursor();
        }

        /// <summary>
        /// Is executed when mouse is pressed down over control.
        /// </summary>
        /// <param name="e">Event object</param>
        protected void OnMouseDown(ScalperMouseNativeEventArgs e)
        {
            this.ProcessMouseDown(e);
            this.UpdateCursor();
        }

        /// <summary>
        /// Is executed when mouse is released.
        /// </summary>
        /// <param name="e">Event object</param>
        protected void OnMouseUp(ScalperMouseNativeEventArgs e)
        {
            // Only the first renderer that reports handling the release gets it; an exception is
            // logged and the next renderer is tried.
            var updated = false;
            foreach (var scalperRenderer in this.Renderers)
            {
                try
                {
                    updated |= scalperRenderer.ProcessMouseUp(e);
                    if (updated)
                    {
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            // Capture is released on every button release, whether or not a renderer handled it,
            // which ends any capture taken in ProcessMouseMove or ProcessMouseDown.
            this.NativeControl.ReleaseMouseCapture();

            if (updated)
            {
                this.RedrawBuffer();
            }

            this.UpdateCursor();

            // after renderers processed themselves
            if (!updated && e.Button == NativeMouseButtons.Right)
            {
                // A renderer that consumes a right-button release therefore suppresses the context
                // menu.
                ShowContextMenu(e);
            }
        }

        /// <summary>
        /// Calls the contextual menu ready.
        /// </summary>
        /// <param name="e">Event object</param>
        protected virtual void ShowContextMenu(ScalperMouseNativeEventArgs e)
        {
            // Renderer items take priority. The ContextMenuRequested callback is asked only when
            // no renderer offers a non-empty list, and no menu appears when both give null.
            var items = this.GetContextMenuItems(e);
            if (items == null)
            {
                items = this.ContextMenuRequested?.Invoke(e);
            }

            if (items != null)
            {
                // The click point is in control coordinates and is converted to screen coordinates
                // for the menu.
                var showPos = this.NativeControl.PointToScreen(e.X, e.Y);
                var nativeContextMenu = new NativeContextMenu()
                {
                    Position = showPos,
                    Items = items.ToList(),
                };
                this.CallContextMenuReady(nativeContextMenu);
            }
        }

        /// <summary>
        /// Is executed when mouse clicked over control.
        /// </summary>
        /// <param name="e">Event object</param>
        protected void OnMouseClick(ScalperMouseNativeEventArgs e)
        {
            // The same first-handler rule applies as in OnMouseUp. NeedRecalculateItems is read
            // after the renderer has seen e, and a true value schedules a model recalculation on
            // top of the repaint.
            var updated = false;
            foreach (var scalperRenderer in this.Renderers)
            {
                try
                {
                    updated |= scalperRenderer.ProcessMouseClick(e);
                    if (updated)
                    {
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            if (updated)
            {
                if (e.NeedRecalculateItems)
                {
                    this.needUpdateLevel2 = true;
                }

                this.RedrawBuffer();
            }

            this.UpdateCursor();
        }

        /// <summary>
        /// Is executed when mouse cursor enters over control.
        /// </summary>
        /// <param name="e">Event object</param>
        protected void OnMouseEnter(EventArgs e)
        {
            // Enter goes to ProcessMouseEnter, empty in this class, and then the cursor is updated
            // for the last known position.
            this.ProcessMouseEnter(e);
            this.UpdateCursor();
        }

        /// <summary>
        /// Is executed when mouse cursor leaves control.
        /// </summary>
        /// <param name="e">Event object</param>
        protected void OnMouseLeave(EventArgs e)
        {
            this.ProcessMouseLeave(e);
            this.UpdateCursor();
        }

        private bool ProcessKeyDownInternal(NativeKeyEventArgs a)
        {
            // The first renderer that handles the key stops the search, restarts the auto-scroll
            // counter at 0 and flags a recalculation.
            var updated = false;
            foreach (var renderer in this.Renderers)
            {
                try
                {
                    updated |= renderer.ProcessKeyDown(a);

                    if (updated)
                    {
                        this.autoScrollCounter = 0;
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            if (updated)
            {
                this.needUpdateLevel2 = true;
            }
            
            // Returns false when no renderer used the key.
            return updated; // let the platform process the keys by itself
        }

        /// <summary>
        /// Custom event for mouse move.
        /// </summary>
        /// <param name="e">Event object</param>
        protected virtual void ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            // Unlike down, up and click, every renderer receives the move, so each can react to
            // the new position; a change reported by any of them triggers the repaint.
            var updated = false;
            foreach (var scalperRenderer in this.Renderers)
            {
                try
                {
                    updated |= scalperRenderer.ProcessMouseMove(e);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            if (updated)
            {
                if (e.NeedRecalculateItems)
                {
                    this.needUpdateLevel2 = true;
                }

                this.RedrawBuffer();

                // Capture is taken only when a renderer asked for it through e; OnMouseUp releases
                // it.
                if (e.NeedMouseCapture)
                {
                    this.NativeControl.CaptureMouse();
                }
            }
        }

        /// <summary>
        /// Custom event for mouse down.
        /// </summary>
        /// <param name="e">Event object</param>
        protected virtual void ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            // The first renderer that handles the press wins, as in OnMouseUp.
            var updated = false;
            foreach (var scalperRenderer in this.Renderers)
            {
                try
                {
                    updated |= scalperRenderer.ProcessMouseDown(e);

                    if (updated)
                    {
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            if (updated)
            {
                this.RedrawBuffer();

                if (e.NeedMouseCapture)
                {
                    this.NativeControl.CaptureMouse();
                }
            }
        }

        /// <summary>
        /// Custom event for mouse leave.
        /// </summary>
        /// <param name="e">Event object</param>
        protected virtual void ProcessMouseLeave(EventArgs e)
        {
            // Leaving the control ends any pending auto-scroll period.
            this.autoScrollCounter = -1;

            var updated = false;
            // Every renderer is told of the leave, and a repaint follows if any of them reports a
            // change.
            foreach (var scalperRenderer in this.Renderers)
            {
                try
                {
                    updated |= scalperRenderer.ProcessMouseLeave(e);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            if (updated)
            {
                this.RedrawBuffer();
            }
        }

        /// <summary>
        /// Custom event for mouse enter.
        /// </summary>
        /// <param name="e">Event object</param>
        protected virtual void ProcessMouseEnter(EventArgs e)
        {
        }

        /// <summary>
        /// Processes PreprocessKeyDown.
        /// </summary>
        /// <param name="keyData">Keys data.</param>
        public virtual bool ProcessKeyDown(NativeKeyEventArgs keyData)
        {
            // The public entry for key presses; the result tells whether a renderer used the key.
            return this.ProcessKeyDownInternal(keyData);
        }

        /// <summary>
        /// Custom event for mouse wheel.
        /// </summary>
        /// <param name="e">Event object</param>
        protected virtual void ProcessMouseWheel(ScalperMouseNativeEventArgs e)
        {
            // Wheel scrolling restarts the auto-scroll counter at 0, and
            // InstanceOnTimer1BackgrEvent then counts it up to AutoScrollDelay. The repaint comes
            // from the recalculation on the background pass, not from marking the buffer here.
            var updated = false;
            foreach (var scalperRenderer in this.Renderers)
            {
                try
                {
                    updated |= scalperRenderer.ProcessMouseWheel(e);

                    if (updated)
                    {
                        this.autoScrollCounter = 0;
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            if (updated)
            {
                this.needUpdateLevel2 = true;
            }
        }

        private void UnsubscribeSymbol(Symbol symbol)
        {
            // A null symbol has nothing to detach.
            if (symbol == null) return;

            symbol.NewQuote -= this.symbol_NewQuote;
            symbol.NewLast -= this.symbol_NewLast;
            symbol.NewLevel2 -= this.symbol_NewLevel2;

            // The symbol from GetTradingSymbol has its own NewLast subscription, removed here in
            // step with SubscribeSymbol.
            var secSymbol = symbol.GetTradingSymbol();
            if (secSymbol != null)
                secSymbol.NewLast -= SecSymbol_NewLast;
        }

        /// <summary>
        /// Subscribe symbol.
        /// </summary>
        /// <param name="symbol">Symbol to subscribe.</param>
        private void SubscribeSymbol(Symbol symbol)
        {
            if (symbol == null) return;

            // These handlers only set flags or reset scale and leave the recalculation to the
            // background loop.
            symbol.NewQuote += this.symbol_NewQuote;
            symbol.NewLast += this.symbol_NewLast;
            symbol.NewLevel2 += this.symbol_NewLevel2;

            var secSymbol = symbol.GetTradingSymbol();
            if (secSymbol != null)
                secSymbol.NewLast += SecSymbol_NewLast;
        }

        private void symbol_NewQuote(Symbol symbol, Quote quote)
        {
            // When the model asks for it, the scale is reset on each incoming quote.
            if (model.IsNoQuoteOnResetScale)
            {
                this.ResetScale();
            }

            this.needUpdateLevel2 = true;
        }
        private void symbol_NewLevel2(Symbol symbol, Level2Quote level2Quote, DOMQuote domQuote)
        {
            this.needUpdateLevel2 = true;
        }
        private void symbol_NewLast(Symbol symbol, Last last)
        {
            this.needUpdateLevel2 = true;
        }
        private void SecSymbol_NewLast(Symbol symbol, Last last)
        {
        }

        /// <summary>
        /// Settings that will appear in the "Customize" dialog.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                // Builds the tree the Customize dialog shows. The general and model groups sit
                // under fixed keys, most renderer settings are added flat, and price panel
                // renderers are nested under DisplayColumns by their Name. The setter looks up the
                // same keys.
                var result = new List<SettingItem>();
                if (this.GeneralSettings != null)
                {
                    result.Add(new SettingItemGroup(nameof(Strings.GeneralSettingsName), this.GeneralSettings.Settings) { Text = loc._(Strings.GeneralTab) });
                }

                if (this.model != null)
                {
                    result.Add(new SettingItemGroup(nameof(Strings.ModelSixtyFourName), this.model.Settings) { Text = loc._(Strings.ModelTab) });
                }

                var groupped = new List<SettingItem>();
                foreach (var scalperRenderer in this.Renderers)
                {
                    if (scalperRenderer is ScalperPricePanelRenderer)
                    {
                        // we will put this renderer in DisplayColumns category
                        groupped.Add(new SettingItemGroup(scalperRenderer.Name, scalperRenderer.Settings) { Text = scalperRenderer.Name });
                    }
                    else
                    {
                        result.AddRange(scalperRenderer.Settings);
                    }
                }

                // The DisplayColumns group is added even when no price panel renderer exists.
                result.Add(new SettingItemGroup(nameof(Strings.DisplayColumns), groupped));
                return result;
            }
            set
            {
                // Groups are looked up by the keys the getter used, so any missing group leaves
                // the current settings untouched.
                var dictionary = new SettingsHolder(value);

                if (dictionary.TryGetValue(nameof(Strings.GeneralSettingsName), out var generalSettingItemGroup) && this.GeneralSettings != null)
                {
                    this.GeneralSettings.Settings = (IList<SettingItem>)generalSettingItemGroup.Value;
                }

                if (dictionary.TryGetValue(nameof(Strings.ModelSixtyFourName), out var modelSettingItemGroup) && this.model != null)
                {
                    model.Settings = (IList<SettingItem>)modelSettingItemGroup.Value;
                }

                // The getter listed the items of non-panel renderers flat, so each of these
                // renderers receives the whole incoming list.
                foreach (var scalperRenderer in this.Renderers)
                {
                    if (!(scalperRenderer is ScalperPricePanelRenderer))
                    {
                        scalperRenderer.Settings = value;
                    }
                }

                if (dictionary.TryGetValue(nameof(Strings.DisplayColumns), out var displayColumnsSettingItemGroup))
                {
                    // Panel groups are matched back to renderers by Name. The first renderer with
                    // that name receives the group, and unknown names are skipped.
                    var rSettings = new SettingsHolder(displayColumnsSettingItemGroup.Value as IList<SettingItem>);
                    foreach (var kvp in rSettings)
                    {
                        var sr = this.Renderers.FirstOrDefault(x => x.Name == kvp.Key);
                        if (sr == null) continue;

                        sr.Settings = kvp.Value.Value as IList<SettingItem>;
                    }

                    // Column sorting is recomputed only when display column settings were
                    // supplied.
                    this.UpdateColumnSorting();
                }

                // The font may have changed, so the row height formula from OnThemeChanged is
                // applied again before layout and redraw.
                this.model.Tick_HeightPixel = (int)Math.Ceiling(this.GeneralSettings.MainTextFont.GetHeight()) + 7;
                this.LayoutRenderers();
                this.RedrawBuffer();
            }
        }

        /// <summary>
        /// Invokes the update of component.
        /// </summary>
        public void OnTimerTick()
        {
            // Marks the buffer for a full repaint, then lets each renderer and the model run their
            // TickAsync step.
            this.bg.IsDirty = true;

            foreach (var scalperRenderer in this.Renderers)
            {
                scalperRenderer.TickAsync();
            }

            this.model?.TickAsync();
        }

        /// <summary>
        /// BackgroundWorkerTimer1 event.
        /// </summary>
        protected virtual void InstanceOnTimer1BackgrEvent()
        {
            // Without a model there is nothing to update until InitDataModel provides one.
            if (this.model == null)
            {
                return;
            }

            this.model.TimerTick();

            // A counter past AutoScrollDelay returns to idle. After a wheel sets it to 0, passes
            // raise it to 31, and the next pass sets it to -1.
            if (this.autoScrollCounter > this.AutoScrollDelay)
            {
                this.autoScrollCounter = -1;
            }

            var updated = false;
            if (this.needUpdateLevel2)
            {
                // The flag is cleared before RecalculateItems, so an event that sets it during the
                // recalculation causes another one on the next pass instead of being lost.
                this.needUpdateLevel2 = false;

                this.model.RecalculateItems();
                updated = true;
            }

            // While a scroll mode is active, the model scrolls one default step per pass and the
            // auto-scroll counter keeps restarting at 0.
            if (this.model.ScrollMode == ScrollMode.Up)
            {
                this.model.ScrollUpDefault();
                this.autoScrollCounter = 0;
            }
            else if (this.model.ScrollMode == ScrollMode.Down)
            {
                this.model.ScrollDownDefault();
                this.autoScrollCounter = 0;
            }

            if (updated)
            {
                this.bg.IsDirty = true;
            }

            // The idle value -1 is never incremented, so only an active counter advances.
            if (this.autoScrollCounter != -1)
            {
                this.autoScrollCounter++;
            }
        }

        /// <summary>
        /// Reset scale by model.
        /// </summary>
        public virtual void ResetScale()
        {
            // The recalculation happens here directly, so the pending flag is cleared and the next
            // pass does not repeat it; both model calls are skipped when model is null.
            this.model?.ResetScale();
            this.needUpdateLevel2 = false;
            this.model?.RecalculateItems();

        }

        /// <summary>
        /// Releases objects that was created before.
        /// </summary>
        public override void Dispose()
        {
            // Symbol handlers come off first so no new flags are raised. Then the background loop
            // is cancelled, renderers are disposed and native mouse handlers are detached before
            // the base class runs its Dispose.
            UnsubscribeSymbol(this.model.Symbol);

            if (this.cts != null)
            {
                this.cts?.Cancel();
                this.cts.Dispose();
                this.cts = null;
            }

            // A renderer that fails to dispose is logged, and the rest are still disposed.
            foreach (var renderer in this.Renderers)
            {
                try
                {
                    renderer.Dispose();
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
            Renderers.Clear();
            if (this.NativeControl != null)
            {
                this.NativeControl.MouseDownNative -= this.NativeControlOnMouseDownNative;
                this.NativeControl.MouseMoveNative -= this.Native_MouseMove;
                this.NativeControl.MouseUpNative -= this.NativeControlOnMouseUpNative;
                this.NativeControl.MouseWheelNative -= this.NativeControlOnMouseWheelNative;
                this.NativeControl.MouseClickNative -= this.NativeControlOnMouseClickNative;
                this.NativeControl.MouseEnterNative -= this.NativeControlOnMouseEnterNative;
                this.NativeControl.MouseLeaveNative -= this.NativeControlOnMouseLeaveNative;

                // Cleared only after all its handlers have been removed.
                this.NativeControl = null;
            }

            base.Dispose();
        }

        private IEnumerable<NativeMenuItem> GetContextMenuItems(NativeMouseEventArgs e)
        {
            // The first renderer that returns a non-empty list supplies the whole menu. An
            // exception is logged and the next renderer is asked, and null means no renderer had
            // items.
            foreach (var scalperRenderer in this.Renderers)
            {
                try
                {
                    var items = scalperRenderer.GetMenuItems(e);
                    if (items != null && items.Count() > 0)
                    {
                        return items;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            return null;
        }

        private void NativeControlOnMouseLeaveNative(NativeMouseEventArgs obj)
        {
            // Native enter and leave carry mouse arguments, but the On* methods take plain
            // EventArgs.
            this.OnMouseLeave(EventArgs.Empty);
        }

        private void NativeControlOnMouseEnterNative(NativeMouseEventArgs obj)
        {
            this.OnMouseEnter(EventArgs.Empty);
        }

        private void NativeControlOnMouseWheelNative(NativeMouseEventArgs e)
        {
            // Each native mouse argument is wrapped in ScalperMouseNativeEventArgs, whose
            // NeedRecalculateItems and NeedMouseCapture flags the handlers check after the
            // renderers have run.
            this.OnMouseWheel(new ScalperMouseNativeEventArgs(e));
        }

        private void NativeControlOnMouseUpNative(NativeMouseEventArgs e)
        {
            this.OnMouseUp(new ScalperMouseNativeEventArgs(e));
        }


        /// <summary>
        /// Handles the, Native Mouse Move event..
        /// </summary>
        protected virtual void Native_MouseMove(NativeMouseEventArgs obj)
        {
            // Virtual, so derived classes can change move handling before OnMouseMove.
            this.OnMouseMove(new ScalperMouseNativeEventArgs(obj));
        }

        private void NativeControlOnMouseDownNative(NativeMouseEventArgs e)
        {
            this.OnMouseDown(new ScalperMouseNativeEventArgs(e));
        }

        private void NativeControlOnMouseClickNative(NativeMouseEventArgs e)
        {
            this.OnMouseClick(new ScalperMouseNativeEventArgs(e));
        }

        /// <summary>
        /// Returns the current rendered image of this component.
        /// </summary>
        public override IntPtr Render()
        {
            // Returns the buffered graphics' current image, the one painted by DrawBitmap.
            return this.bg.CurrentImage;
        }
    }
}
