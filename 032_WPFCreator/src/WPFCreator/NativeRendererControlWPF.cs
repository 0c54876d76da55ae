/*
 * Hosts images produced from native bitmap handles inside a WPF element and translates WPF input,
 * cursor, tooltip, focus and visibility into the platform's native control interfaces. RenderImage
 * turns a handle into a frozen BitmapSource, frees the handle, and queues SetBitmapSource on the
 * dispatcher; that stores the image and invalidates the element so OnRender draws it. Layout,
 * render-size and visibility changes are copied into plain fields, which Position, Size, Bounds
 * and IsDisplayed report. Each mouse override converts the WPF event arguments into
 * NativeMouseEventArgs and raises the matching native event.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using WPFCreator.WinAPI;
using Cursor = System.Windows.Input.Cursor;
using Key = System.Windows.Input.Key;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using Size = System.Drawing.Size;
using UserControl = System.Windows.Controls.UserControl;

#pragma warning disable CS8618

namespace WPFCreator
{
    internal class NativeRendererControlWPF : FrameworkElement, IRenderingNativeControl, INativeControl, IBound, IPointToScreen, IDisposeImage, IModifierKeys, ITooltip, IThemeChanged
    {
        #region Fields

        /// <summary>
        /// Left and top margin, refreshed on every LayoutUpdated and reported as Position and as
        /// the origin of Bounds.
        /// </summary>
        private int marginLeftCached;
        private int marginTopCached;
        /// <summary>
        /// Render size truncated to whole units, refreshed in OnRenderSizeChanged before Resize is
        /// raised.
        /// </summary>
        private int widthCached;
        private int heightCached;
        private NativeCursors cursor = NativeCursors.Default;
        /// <summary>
        /// Mirror of IsVisible kept by the IsVisibleChanged handler; IsDisplayed returns it without
        /// touching dependency properties.
        /// </summary>
        private bool isVisibleCached;
        /// <summary>
        /// Last text given through ITooltip.ToolTip; new values are compared with it, so setting
        /// the same text again does nothing.
        /// </summary>
        private string prevToolTip;

        /// <summary>
        /// When true, modifier keys are sampled in each OnRender and ModifierKeys returns that
        /// sample instead of the live keyboard state.
        /// </summary>
        public bool CacheModifierKeysOnDraw { get; set; }

        /// <summary>
        /// One tooltip reused for all texts; only its content and visibility change.
        /// </summary>
        private readonly ToolTip toolTipInstance = new ToolTip();
        /// <summary>
        /// Image drawn by OnRender; while it is null, nothing is drawn.
        /// </summary>
        private BitmapSource currentBitmapSource;

        #endregion

        #region Constructor


        public event Action? Resize;
        public event Action? OnThemeChangedEvent;
        public event Action<NativeMouseEventArgs>? MouseDownNative;
        public event Action<NativeMouseEventArgs>? MouseMoveNative;
        public event Action<NativeMouseEventArgs>? MouseUpNative;
        public event Action<NativeMouseEventArgs>? MouseWheelNative;
        public event Action<NativeMouseEventArgs>? MouseClickNative;
        public event Action<NativeMouseEventArgs>? MouseEnterNative;
        public event Action<NativeMouseEventArgs>? MouseLeaveNative;

        public NativeCursors CursorNative
        {
            get => cursor;
            set
            {
                cursor = value;
                
                // Any value not listed, including Default, maps to the arrow cursor.
                Cursor = CursorNative switch
                {
                    NativeCursors.Hand => System.Windows.Input.Cursors.Hand,
                    NativeCursors.HorizontalSplit => System.Windows.Input.Cursors.SizeWE,
                    NativeCursors.VerticalScroll => System.Windows.Input.Cursors.ScrollNS,
                    NativeCursors.Move => System.Windows.Input.Cursors.SizeAll,
                    NativeCursors.VerticalSplit => System.Windows.Input.Cursors.SizeNS,
                    NativeCursors.HorizontalScroll => System.Windows.Input.Cursors.ScrollWE,
                    _ => System.Windows.Input.Cursors.Arrow,
                };
            }
        }

        public bool FocusedNative => IsFocused;
        public INativeLayout? Layout { get; set; }

        /// <summary>
        /// Assignments are ignored; Position, Size and Bounds report the cached margin and render
        /// size.
        /// </summary>
        public System.Drawing.Point Position
        {
            get => new System.Drawing.Point(marginLeftCached, marginTopCached);
            set { }
        }

        public Size Size
        {
            get => new Size(widthCached, heightCached);
            set { }
        }

        public System.Drawing.Rectangle Bounds
        {
            get => new System.Drawing.Rectangle(marginLeftCached, marginTopCached, widthCached, heightCached);
            set { }
        }

        public NativeModifierKeys ModifierKeys
        {
            get
            {
                if (CacheModifierKeysOnDraw)
                    return CachedModifierKeys;

                // Keyboard state belongs to the UI thread, so calls from other threads are
                // marshaled synchronously through the application dispatcher.
                if (!System.Windows.Application.Current.Dispatcher.CheckAccess())
                    return System.Windows.Application.Current.Dispatcher.Invoke(() => Keyboard.Modifiers.ToNative());

                return Keyboard.Modifiers.ToNative();
            }
        }

        private NativeModifierKeys CachedModifierKeys { get; set; }

        /// <summary>
        /// Focusable lets OnMouseDown take keyboard focus, a null FocusVisualStyle stops WPF
        /// drawing a focus rectangle, and layout rounding snaps the element to whole pixels.
        /// </summary>
        public NativeRendererControlWPF()
        {
            LayoutUpdated += NativeRendererControl2_LayoutUpdated;
            IsVisibleChanged += NativeRendererControlWPF_IsVisibleChanged;
            Focusable = true;
            FocusVisualStyle = null;
            UseLayoutRounding = true;
        }

        /// <summary>
        /// RenderImage reaches this through the dispatcher; InvalidateVisual schedules OnRender to
        /// draw the new image.
        /// </summary>
        public void SetBitmapSource(BitmapSource next)
        {
            currentBitmapSource = next;
            
            InvalidateVisual();
        }

        public void RenderImage(nint imageDescriptor)
        {
            // The handle is deleted inside ToBitmapSource whether or not conversion succeeds; a
            // failed conversion returns here and leaves the displayed image unchanged.
            var bitmap = ToBitmapSource(imageDescriptor);
            if (bitmap == null)
                return;
            // Freezing makes the bitmap read-only and readable from the UI thread, and BeginInvoke
            // queues the swap without waiting for it.
            bitmap.Freeze();
            base.Dispatcher.BeginInvoke(new Action(() => { SetBitmapSource(bitmap); }));
        }

        public bool IsDisplayed() => isVisibleCached;

        protected override void OnRender(DrawingContext drawingContext)
        {
            try
            {
                // Sampling here gives ModifierKeys the state at the moment of the last draw.
                if (CacheModifierKeysOnDraw)
                {
                    CachedModifierKeys = Keyboard.Modifiers.ToNative();
                }
                
                if (currentBitmapSource != null)
                {
                    // The image is placed at the top left at its own width and height in
                    // device-independent units, not stretched to the control's size.
                    Rect destRect = new Rect(0, 0, currentBitmapSource.Width, currentBitmapSource.Height);
                    drawingContext.DrawImage(currentBitmapSource, destRect);
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Takes ownership of the handle: DeleteObject in the finally block releases it on success
        /// and failure alike. A Win32Exception yields null; other exceptions propagate after the
        /// handle is freed.
        /// </summary>
        private static BitmapSource ToBitmapSource(nint hBitmap)
        {
            BitmapSource? result = null;
            try
            {
                result = Imaging.CreateBitmapSourceFromHBitmap(
                    hBitmap,
                    IntPtr.Zero,
                    Int32Rect.Empty,
                    BitmapSizeOptions.FromEmptyOptions());
            }
            catch (Win32Exception)
            {
                result = null;
            }
            finally
            {
                _ = WinAPI.WinAPI.DeleteObject(hBitmap);
            }

            return result;
        }

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);
            // Taking focus on any press lets the control receive keyboard input afterwards.
            Focus();
            MouseDownNative?.Invoke(ConvertEventArgs(e, this));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            MouseMoveNative?.Invoke(ConvertEventArgs(e, this));
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            base.OnMouseUp(e);
            // Click is raised before Up on every release, and both report the released button.
            MouseClickNative?.Invoke(ConvertEventArgs(e, this, true));
            MouseUpNative?.Invoke(ConvertEventArgs(e, this, true));
        }

        protected override void OnMouseWheel(MouseWheelEventArgs e)
        {
            base.OnMouseWheel(e);
            MouseWheelNative?.Invoke(ConvertEventArgs(e, this));
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            MouseEnterNative?.Invoke(ConvertEventArgs(e, this));
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            MouseLeaveNative?.Invoke(ConvertEventArgs(e, this));
        }

        public bool Visible
        {
            get => Visibility == Visibility.Visible;
            set
            {
                // Called from another thread, the setter re-enters itself synchronously through
                // the dispatcher.
                if (!Dispatcher.CheckAccess())
                {
                    Dispatcher.Invoke(() => Visible = value);
                    return
                        ;
                }

                // False collapses the element, so it takes no layout space.
                Visibility = value ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        public System.Drawing.Point PointToScreen(int x, int y)
        {
            var point = new Point(x, y);
            // The cast to int truncates fractional screen coordinates toward zero.
            point = PointToScreen(point);
            return new System.Drawing.Point((int)point.X, (int)point.Y);
        }

        public void DisposeImage(nint image)
        {

        }

        #endregion

        #region Implementation

        public void OnThemeChanged()
        {
            OnThemeChangedEvent?.Invoke();
        }


        bool IRenderingNativeControl.CaptureMouse() => CaptureMouse();

        void IRenderingNativeControl.ReleaseMouseCapture() => ReleaseMouseCapture();

        /// <summary>
        /// Sizes are stored before Resize fires, so handlers reading Size or Bounds see the new
        /// values.
        /// </summary>
        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            widthCached = (int)RenderSize.Width;
            heightCached = (int)RenderSize.Height;

            Resize?.Invoke();
        }

        private void NativeRendererControl2_LayoutUpdated(object? sender, EventArgs e)
        {
            // Only the margin is recorded, so Position reflects Margin rather than where the
            // parent panel placed the control.
            marginLeftCached = (int)Margin.Left;
            marginTopCached = (int)Margin.Top;
        }

        private void NativeRendererControlWPF_IsVisibleChanged(object sender,
            DependencyPropertyChangedEventArgs e)
        {
            isVisibleCached = IsVisible;
        }

        /// <summary>
        /// Reports at most one button, left taking precedence over right; the click count is always
        /// 1 and the wheel delta 0.
        /// </summary>
        public static NativeMouseEventArgs ConvertEventArgs(MouseEventArgs e, IFrameworkInputElement control)
        {
            var point = e.GetPosition(control);

            var buttons = NativeMouseButtons.None;
            if (e.LeftButton == MouseButtonState.Pressed)
                buttons = NativeMouseButtons.Left;
            else if (e.RightButton == MouseButtonState.Pressed)
                buttons = NativeMouseButtons.Right;
            
            return new NativeMouseEventArgs(buttons, 1, (int)point.X, (int)point.Y, 0);
        }

        public static NativeMouseEventArgs ConvertEventArgs(MouseButtonEventArgs e, IFrameworkInputElement control,
            bool up = false)
        {
            var point = e.GetPosition(control);

            var buttons = NativeMouseButtons.None;

            // On release the button is no longer pressed, so ChangedButton identifies it; unlisted
            // buttons leave None.
            if (up)
                buttons = e.ChangedButton switch
                {
                    MouseButton.XButton1 => NativeMouseButtons.XButton1,
                    MouseButton.Left => NativeMouseButtons.Left,
                    MouseButton.Right => NativeMouseButtons.Right,
                    MouseButton.XButton2 => NativeMouseButtons.XButton2,
                    MouseButton.Middle => NativeMouseButtons.Middle,
                    _ => buttons
                };
            else
            {
                // Only the first pressed button in the order middle, left, right, X1, X2 is
                // reported; for example, left and right held together yield Left.
                if (e.MiddleButton == MouseButtonState.Pressed)
                    buttons = NativeMouseButtons.Middle;
                else if (e.LeftButton == MouseButtonState.Pressed)
                    buttons = NativeMouseButtons.Left;
                else if (e.RightButton == MouseButtonState.Pressed)
                    buttons = NativeMouseButtons.Right;
                else if (e.XButton1 == MouseButtonState.Pressed)
                    buttons = NativeMouseButtons.XButton1;
                else if (e.XButton2 == MouseButtonState.Pressed)
                    buttons = NativeMouseButtons.XButton2;
            }

            return new NativeMouseEventArgs(buttons, e.ClickCount, (int)point.X, (int)point.Y, 0);
        }

        private static NativeMouseEventArgs ConvertEventArgs(MouseWheelEventArgs e, IFrameworkInputElement control)
        {
            var point = e.GetPosition(control);
            var delta = e.Delta;
            // Deltas that are already a multiple of 120 pass through; others are multiplied by
            // 120, so 240 stays 240 while 60 becomes 7200.
            if ((e.Delta%120) !=0 )
            {
                delta = e.Delta * 120;
            }
            return new NativeMouseEventArgs(NativeMouseButtons.None, 0, (int)point.X, (int)point.Y, delta);
        }

        #endregion

        #region ITooltip Members

        string ITooltip.ToolTip
        {
            get => prevToolTip;
            set
            {
                // An open tooltip is closed so it does not keep showing the old content; null or
                // empty text hides the instance rather than detaching it.
                if (prevToolTip != value)
                {
                    if (toolTipInstance.IsOpen)
                    {
                        toolTipInstance.IsOpen = false;
                    }
                    
                    toolTipInstance.Visibility = string.IsNullOrEmpty(value) ? Visibility.Hidden : Visibility.Visible;
                    toolTipInstance.Content = value;
                    ToolTip = toolTipInstance;
                    
                    prevToolTip = value;
                }
            }
        }

        #endregion

        #region INativeControl Members

        bool INativeControl.IsEnabled
        {
            get => IsEnabled;
            set => IsEnabled = value;
        }

        #endregion
    }
}
