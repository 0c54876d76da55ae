/*
 * A WPF window that implements the platform's INativeWindow and related interfaces, hosting a
 * Chromium-based HTML control or other native controls inside a single Grid. The constructor reads
 * NativeWindowParameters to choose the chrome, caption, borders, owner and sticking, then creates
 * the main browser unless the window is a control host. Most setters reach WPF through
 * Dispatcher.Invoke, so other threads can call them. Cached fields for Topmost, window state, last
 * size and restore bounds let getters answer without the dispatcher. A Win32 hook installed in
 * OnSourceInitialized reports caption drags, can block width resizing and fits maximized bounds
 * around one static control panel window, while closing goes through CloseOrHideWindow, which
 * destroys or hides the window depending on caching behavior.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shell;
using System.Windows.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using WPFCreator;

namespace WPFChromiumCreator
{
	internal class MitanoWPFWindow : Window, INativeWindow, INativeDispatcher, INativeControl, IBound, IPointToScreen, IDisposable, IThemeChanged
	{
		private const int RESIZE_WIDTH = 3;

		private const int HEADER_HEIGTH = 18;

		private readonly Grid content;

		private readonly WPFWindowSticking currentStickingStrategy;

		private readonly BrowserUsageType browserUsageType;

		private readonly MitanoWPFWindowCaption caption;

		/// <summary>
		/// Changed only through ChildMode. While true the window itself is Hidden, so IsDisplayed
		/// answers from Layout instead.
		/// </summary>
		private bool childMode;

		/// <summary>
		/// The single control panel window, set by the constructor when IsControlPanel is true.
		/// Later windows use it as their default owner, and maximized bounds are measured against
		/// it.
		/// </summary>
		internal static MitanoWPFWindow ControlPanelWindow;

		/// <summary>
		/// Decides whether a close destroys the window (Destroy) or turns into a hide so the window
		/// can be reused.
		/// </summary>
		private readonly CachingBehavior creationBehavior;

		private readonly NativeResizeMode originalResizeMode;

		/// <summary>
		/// Context of the latest CloseOrHideWindow call, handed to ClosingNative subscribers in
		/// OnClosing.
		/// </summary>
		private PluginClosingContext closingContext;

		/// <summary>
		/// While either this flag or isClosed is true, INativeWindow.Close returns without doing
		/// anything.
		/// </summary>
		private bool isClosing;

		private bool isClosed;

		/// <summary>
		/// Set by Dispose so activation and deactivation handlers stop running while the browser is
		/// torn down.
		/// </summary>
		private bool startDisposing;

		private readonly bool subProcessWasTerminated;

		/// <summary>
		/// Mirror of Topmost kept up to date by OnTopMostChanged, so TopMostNative can be read
		/// without the dispatcher.
		/// </summary>
		private bool topMostCached;

		private bool locked;

		/// <summary>
		/// Last known WPF window state, or the parent's state copied by OnParentWindowStateChanged.
		/// It is volatile because IsDisplayed reads it without the dispatcher.
		/// </summary>
		private volatile WindowState windowsStateCached;

		/// <summary>
		/// Bounds the window had while Normal, updated by location and render-size changes and
		/// reapplied when it leaves Maximized for Normal.
		/// </summary>
		private System.Drawing.Rectangle restoreBoundsNative;

		private INativeLayout layout;

		private readonly IClipboardManager clipboardManager;

		/// <summary>
		/// Size from the latest render-size change; it is zero until the first layout pass.
		/// </summary>
		private System.Drawing.Size lastSizeByEvent;

		/// <summary>
		/// Per-key pressed flag: true from a KeyDown until its KeyUp, which is how auto-repeat is
		/// detected.
		/// </summary>
		private readonly Dictionary<Key, bool> repeatedKeyState = new Dictionary<Key, bool>();

		/// <summary>
		/// True between a caption press that raised StartMovingWindow and the button-up that ends
		/// it, so EndMovingWindow pairs with that press.
		/// </summary>
		private bool isResizingNow;

		/// <summary>
		/// Control panel state seen by the previous StateChanged, used to detect a change from
		/// Normal to Minimized.
		/// </summary>
		private static WindowState controlCenterPreviousWindowState;

		/// <summary>
		/// State that an owned maximized window returns to on its next state change after the
		/// control panel was minimized.
		/// </summary>
		private WindowState? rememberedState;

		private Border windowBorderExternal;

		private Border windowBorderInternal;

		private System.Drawing.Color borderExternalColor;

		private System.Drawing.Color borderExternalFocusedColor;

		private System.Drawing.Color borderInternalColor;

		private bool focusedForBorders;

		public bool CloseWindowBySecondClick { get; set; } = true;


		/// <summary>
		/// Falls back to the Layout's element when content is null; the as-cast yields null if that
		/// element is not a Grid.
		/// </summary>
		internal Grid ActualContent
		{
			get
			{
				if (content == null)
				{
					WPFLayout obj = Layout as WPFLayout;
					return ((obj != null) ? obj.FrameworkElement : null) as Grid;
				}
				return content;
			}
		}

		/// <summary>
		/// Setting the same value does nothing. A change hides or shows the window and caption,
		/// forces NoResize while in child mode, repositions the main browser and raises
		/// ChildModeChanged. After the window has closed, only the flag is stored.
		/// </summary>
		public bool ChildMode
		{
			get
			{
				return childMode;
			}
			internal set
			{
				if (childMode != value)
				{
					childMode = value;
					if (isClosed)
					{
						return;
					}
					if (childMode)
					{
						if (caption != null)
						{
							caption.Visible = false;
						}
						base.Visibility = Visibility.Hidden;
					}
					else
					{
						if (caption != null)
						{
							caption.Visible = true;
						}
						base.Visibility = Visibility.Visible;
					}
					UpdateResizeMode();
					UpdateMainBrowserPosition();
					this.ChildModeChanged?.Invoke();
				}
			}
		}

		/// <summary>
		/// Returns the WPF Owner only when it implements INativeWindow; otherwise null.
		/// </summary>
		public INativeWindow OwnerNative
		{
		    get => this.Owner as INativeWindow;
		    set
		    {
		    }
		}

		internal MitanoWPFWindow OwnerWindow { get; set; }

		public event Action ChildModeChanged;

		/// <summary>
		/// The getter requires Background to be a SolidColorBrush, or the cast throws. The ARGB
		/// channels are copied one to one between the two color types.
		/// </summary>
		public System.Drawing.Color BackColor
		{
			get
			{
				System.Windows.Media.Color color = ((SolidColorBrush)base.Background).Color;
				return System.Drawing.Color.FromArgb(color.A, color.R, color.G, color.B);
			}
			set
			{
				base.Background = new SolidColorBrush(System.Windows.Media.Color.FromArgb(value.A, value.R, value.G, value.B));
			}
		}


		/// <summary>
		/// content is created before InitializeWindowBorder and CreateMainBrowser, because both add
		/// children to it.
		/// </summary>
		public MitanoWPFWindow(NativeWindowParameters windowParameters)
		{
			base.WindowStyle = (WindowStyle)windowParameters.WindowStyle;
			originalResizeMode = windowParameters.ResizeMode;
			// ChildMode and Locked are still false here, so this applies the original resize mode.
			UpdateResizeMode();
			base.WindowStartupLocation = WindowStartupLocation.Manual;
			base.AllowsTransparency = windowParameters.AllowsTransparency;
			browserUsageType = windowParameters.BrowserUsageType;
			creationBehavior = windowParameters.CachingBehavior;
			base.AllowDrop = windowParameters.AllowDrop;
			base.Topmost = windowParameters.Topmost;
			base.ShowInTaskbar = false;
			base.UseLayoutRounding = true;
			clipboardManager = new ClipboardManager();
			// The control panel registers itself in the static field and appears in the taskbar.
			// It becomes owner of the shared cache window once its handle exists, and it can only
			// be minimized.
			if (windowParameters.IsControlPanel)
			{
				ControlPanelWindow = this;
				ControlPanelWindow.ShowInTaskbar = true;
				ControlPanelWindow.SourceInitialized += delegate
				{
					NativeHTMLControl.cacheWindow.Owner = this;
				};
				// Set after UpdateResizeMode, so it lasts until Locked or ChildMode call
				// UpdateResizeMode again, which restores originalResizeMode.
				ControlPanelWindow.ResizeMode = ResizeMode.CanMinimize;
				new ScreenToolbarSticking(this);
				ControlPanelWindow.StateChanged += ControlPanelWindow_StateChanged;
			}
			else
			{
				// An individual full-screen plugin is owned by the full-screen window when one
				// exists. Other individual windows are owned by the control panel unless
				// independent windows are configured, and an owned WPF window minimizes with its
				// owner and stays above it.
				if (windowParameters.WindowBehavior == NativeWindowBehavior.Indivudual)
				{
					if (windowParameters.PluginType == PluginType.FullScreen && FullScreenWindow.Instance != null)
					{
						base.Owner = FullScreenWindow.Instance;
					}
					else if (!WPFCreator.WPFChromiumCreator.independentWindows)
					{
						base.Owner = ControlPanelWindow;
					}
				}
				if (windowParameters.StickingEnabled == StickyWindowBehavior.Enabled)
				{
					currentStickingStrategy = new WPFWindowSticking(this);
				}
			}
			bool useDefaultStyle = true;
			// A resizable window with a header gets an 18-unit caption and a 3-unit resize band. A
			// fixed-size window with a header gets a 32-unit caption and no band. Every other
			// window drops the system frame and gets no caption object.
			if (windowParameters.ResizeMode == NativeResizeMode.WithBorder && windowParameters.HeaderVisible)
			{
				WindowChrome chrome = new WindowChrome
				{
					CaptionHeight = 18.0,
					UseAeroCaptionButtons = false,
					ResizeBorderThickness = new Thickness(3.0),
					GlassFrameThickness = new Thickness(0.0),
					CornerRadius = new CornerRadius(0.0)
				};
				WindowChrome.SetWindowChrome(this, chrome);
			}
			else if (windowParameters.ResizeMode == NativeResizeMode.NoResize && windowParameters.HeaderVisible)
			{
				WindowChrome chrome = new WindowChrome
				{
					CaptionHeight = 32.0,
					UseAeroCaptionButtons = false,
					ResizeBorderThickness = new Thickness(0.0),
					GlassFrameThickness = new Thickness(0.0),
					CornerRadius = new CornerRadius(0.0)
				};
				WindowChrome.SetWindowChrome(this, chrome);
				useDefaultStyle = true;
			}
			else
			{
				base.WindowStyle = WindowStyle.None;
				useDefaultStyle = false;
			}
			content = new Grid();
			base.Content = content;
			if (useDefaultStyle)
			{
				caption = new MitanoWPFWindowCaption(this)
				{
					AllowActionsButton = windowParameters.AllowActionsButton,
					AllowCloseButton = windowParameters.AllowCloseButton,
					AllowMaximizeButton = windowParameters.AllowMaximizeButton,
					AllowMinimizeButton = windowParameters.AllowMaximizeButton,
					AllowFullScreenButton = windowParameters.AllowFullScreenButton,
					CloseOffsetX = windowParameters.CloseButtonOffsetX
				};
				caption.OnButtonClick += Caption_OnButtonClick;
				caption.OnHoverButtonChanged += Caption_OnHoverButtonChanged;
				caption.Moving += delegate(NativeMovingCancelEventArgs args)
				{
					this.Moving?.Invoke(args);
				};
			}
			// Control hosts and resizable windows get the two-line frame drawn by
			// InitializeWindowBorder.
			if (browserUsageType == BrowserUsageType.Control || windowParameters.ResizeMode == NativeResizeMode.WithBorder)
			{
				InitializeWindowBorder();
			}
			CreateMainBrowser();
			// Seeds the cached state before any StateChanged has run.
			windowsStateCached = base.WindowState;
			base.Loaded += WPFWindow_Loaded;
			base.IsVisibleChanged += WPFWindow_IsVisibleChanged;
		}

		static MitanoWPFWindow()
		{
			// Overriding the Topmost metadata attaches a change callback, so topMostCached follows
			// every Topmost change, including those not made through TopMostNative.
			TopmostProperty.OverrideMetadata(typeof(MitanoWPFWindow), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.None, OnTopMostChanged));
		}

		private static void OnTopMostChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			MitanoWPFWindow window = d as MitanoWPFWindow;
			if (window != null)
			{
				window.topMostCached = window.Topmost;
			}
		}

		private void CreateMainBrowser()
		{
			// Control hosts get no main browser; their content comes from CreateHTMLControl,
			// CreateRenderingControl and CreateSplitterControl.
			if (browserUsageType == BrowserUsageType.Control)
			{
				return;
			}
			IHTMLNativeControl browser = (Browser = NativeHTMLControl.CreateNativeHTMLControl());
			NativeHTMLControl nativeHTMLControl = browser as NativeHTMLControl;
			if (nativeHTMLControl != null)
			{
				// Only a concrete NativeHTMLControl gets a layout and a drag hook. A press on a
				// draggable page element moves the window only when this is the control panel.
				nativeHTMLControl.Layout = new WPFLayout(nativeHTMLControl);
				nativeHTMLControl.OnMouseDownOnDraggableElement += delegate
				{
					MouseDownOnDraggableElement();
				};
			}
			UpdateMainBrowserPosition();
			content.Children.Add((FrameworkElement)browser);
		}

		private void UpdateMainBrowserPosition()
		{
			if (Browser != null)
			{
				// A child main window shows the browser as a 50-unit strip at the top; every other
				// kind lets it fill the grid with no margin.
				if (browserUsageType == BrowserUsageType.ChildMainWindow)
				{
					((FrameworkElement)Browser).VerticalAlignment = VerticalAlignment.Top;
					((FrameworkElement)Browser).Height = 50.0;
					((FrameworkElement)Browser).Margin = new Thickness(0.0, 0.0, 0.0, 0.0);
				}
				else
				{
					((FrameworkElement)Browser).Margin = default(Thickness);
				}
			}
		}

		protected override void OnSourceInitialized(EventArgs e)
		{
			base.OnSourceInitialized(e);
			// From here on the INativeWindow.WindowState setter applies changes; before this point
			// it ignores them.
			WindowIsInitialized = true;
			HwndSource hwndSource = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
			// The hook needs a real HWND, which exists only after source initialization.
			hwndSource.AddHook(WndProc);
			if (WPFCreator.WPFChromiumCreator.useSoftwareRenderMode)
			{
				hwndSource.CompositionTarget.RenderMode = RenderMode.SoftwareOnly;
			}
		}

		private void WPFWindow_Loaded(object sender, RoutedEventArgs e)
		{
			CallWindowLoadedNative();
		}

		/// <summary>
		/// Also callable directly, so WindowLoadedNative can be raised without a WPF Loaded event.
		/// </summary>
		internal void CallWindowLoadedNative()
		{
			this.WindowLoadedNative?.Invoke();
		}

		public event Action<NativeKeyEventArgs> NativeKeyDown;

		public event Action<NativeKeyEventArgs> NativeKeyUp;

		public event Action WindowLoadedNative;

		public event Action ClosedNative;

		public event Action OnActionButtonClick;

		public event Action OnFullScreenButtonClick;

		public event Action<INativeWindow> VisibleChangedNative;

		public event Action<NativeDragEventArgs> OnDropNative;

		public event Action<NativeDragEventArgs> OnDragOverNative;

		public event Action<System.Drawing.Size> Resize;

		public event Action<INativeWindow> StartMovingWindow;

		public event Action<INativeWindow> EndMovingWindow;

		public event Action<NativeCancelEventArgs> ClosingNative;

		public event Action<NativeCancelEventArgs> HidingNative;

		public event Action<INativeWindow> LocationChangedNative;

		public event Action<NativeMovingCancelEventArgs> Moving;

		public event Action<NativeWindowCaptionButtonType> OnCaptionButtonHoveredChanged;

		public event Action WindowStateChanged;

		public event Action ActivatedNative;

		public event Action<INativeWindow> DeactivatedNative;

		public string Text
		{
			get
			{
				return base.Title;
			}
			set
			{
				// Runs synchronously on the UI thread, so the caption and Title are both updated
				// before the setter returns.
				base.Dispatcher.Invoke(DispatcherPriority.Normal, (Action)delegate
				{
					if (caption != null)
					{
						caption.Caption = value;
					}
					base.Title = value;
				});
			}
		}

		public bool Locked
		{
			get
			{
				return locked;
			}
			set
			{
				// Locking forces NoResize through UpdateResizeMode. Unlocking restores the
				// original mode unless the window is in child mode.
				locked = value;
				UpdateResizeMode();
			}
		}

		public bool IsVisibleNative
		{
			get
			{
				return base.Visibility == Visibility.Visible;
			}
		}

		/// <summary>
		/// A Hidden window, as in child mode, counts as displayed when its Layout is visible, and
		/// as not displayed when there is no Layout. Otherwise the window must be visible and,
		/// going by the cached state, not minimized.
		/// </summary>
		public virtual bool IsDisplayed
		{
			get
			{
				if (base.Visibility == Visibility.Hidden)
				{
					INativeLayout layout = Layout;
					if (layout == null)
					{
						return false;
					}
					return layout.Visible;
				}
				if (base.IsVisible)
				{
					return windowsStateCached != WindowState.Minimized;
				}
				return false;
			}
		}

		public bool WindowIsInitialized { get; set; }

		public bool TopMostNative
		{
			get
			{
				return topMostCached;
			}
			// The comparison uses the cached value, so repeating the current value skips the
			// dispatcher call. Setting true first clears Topmost on every window of the
			// application, so at most one window set through here stays topmost.
			set
			{
				if (value != TopMostNative)
				{
					base.Dispatcher.Invoke(DispatcherPriority.Normal, (Action)delegate
					{
						if (value)
						{
							Window[] array = System.Windows.Application.Current.Windows.OfType<Window>().ToArray();
							foreach (Window window in array)
							{
								if (window.Topmost)
								{
									window.Topmost = false;
								}
							}
						}
						base.Topmost = value;
					});
				}
			}
		}

		public bool ShowInTaskbarNative
		{
			get
			{
				return base.ShowInTaskbar;
			}
			set
			{
				base.ShowInTaskbar = value;
			}
		}

		public System.Drawing.Rectangle RestoreBoundsNative
		{
			get
			{
				System.Drawing.Rectangle rectangle = restoreBoundsNative;
				return new System.Drawing.Rectangle(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height);
			}
			// Writes are dropped while a Layout is assigned.
			set
			{
				if (layout == null)
				{
					restoreBoundsNative = value;
				}
			}
		}

		INativeMouse INativeWindow.Mouse
		{
			get
			{
				return WPFMouse.Instance;
			}
		}

		INativeKeyboard INativeWindow.KeyBoard
		{
			get
			{
				return WPFKeyboard.Instance;
			}
		}

		public IHTMLNativeControl Browser { get; set; }

		INativeScreens INativeWindow.Screen
		{
			get
			{
				return WPFScreen.Instance;
			}
		}

		/// <summary>
		/// A null stream is ignored, and a stream that does not decode as an image leaves the icon
		/// unchanged.
		/// </summary>
		public System.IO.Stream IconStream
		{
			set
			{
				if (value == null)
				{
					return;
				}
				try
				{
					BitmapFrame val = BitmapFrame.Create(value);
					base.Icon = val;
				}
				catch
				{
				}
			}
		}

		public INativeLayout Layout
		{
			get
			{
				return layout;
			}
			internal set
			{
				layout = value;
			}
		}

		/// <summary>
		/// In child mode the check climbs from the focused element to the nearest Grid and, if that
		/// Grid is not content, goes up one level more. The window counts as focused only when the
		/// climb ends at content. Any failure, including a climb that runs out of parents, returns
		/// false; outside child mode IsActive decides.
		/// </summary>
		public bool FocusedNative
		{
			get
			{
				if (ChildMode)
				{
					try
					{
						Window window = Window.GetWindow(content);
						if (window != null)
						{
							IInputElement focusedElement = FocusManager.GetFocusedElement(window);
							if (focusedElement != null)
							{
								DependencyObject parent = VisualTreeHelper.GetParent((DependencyObject)focusedElement);
								while (!(parent is Grid))
								{
									parent = VisualTreeHelper.GetParent(parent);
								}
								try
								{
									if (parent != content && parent != null)
									{
										parent = VisualTreeHelper.GetParent(parent);
									}
								}
								catch
								{
								}
								return parent == content;
							}
						}
					}
					catch
					{
					}
					return false;
				}
				return base.IsActive;
			}
		}

		/// <summary>
		/// When hosted in a Layout, the position is the screen point of the element's top-left
		/// margin within its parent. If that parent is missing, has no presentation source, or the
		/// conversion throws, the window's own Left/Top is returned. A maximized window reports the
		/// origin from ProcessWindowMaximizedPosition instead.
		/// </summary>
		public System.Drawing.Point Position
		{
			get
			{
				System.Drawing.Point result = new System.Drawing.Point((int)base.Left, (int)base.Top);
				if (layout != null)
				{
					try
					{
						WPFLayout wpfLayout = layout as WPFLayout;
						FrameworkElement parentElement = wpfLayout?.FrameworkElement.Parent as FrameworkElement;
						if (parentElement == null || PresentationSource.FromVisual(parentElement) == null)
						{
							return result;
						}
						Point marginPoint = new Point(wpfLayout.FrameworkElement.Margin.Left, wpfLayout.FrameworkElement.Margin.Top);
						Point screenPoint = parentElement.PointToScreen(marginPoint);
						result = new System.Drawing.Point((int)screenPoint.X, (int)screenPoint.Y);
					}
					catch
					{
						return result;
					}
				}
				if (base.WindowState == WindowState.Maximized)
				{
					result = ProcessWindowMaximizedPosition(new WindowInteropHelper(this).Handle, true).Location;
				}
				return result;
			}
			set
			{
				base.Dispatcher.Invoke(DispatcherPriority.Normal, (Action)delegate
				{
					base.Left = value.X;
					base.Top = value.Y;
				});
			}
		}

		/// <summary>
		/// The hosted size comes from the Layout. Otherwise it is the latest render size, falling
		/// back to Width/Height before the first render, when both sides are zero. The setter
		/// clamps each side to at least 1, so a 0×300 request becomes 1×300.
		/// </summary>
		public System.Drawing.Size Size
		{
			get
			{
				if (layout != null)
				{
					return new System.Drawing.Size((int)layout.Width, (int)layout.Height);
				}
				if (lastSizeByEvent.Width == 0 && lastSizeByEvent.Height == 0)
				{
					return new System.Drawing.Size((int)base.Width, (int)base.Height);
				}
				return new System.Drawing.Size(lastSizeByEvent.Width, lastSizeByEvent.Height);
			}
			set
			{
				base.Dispatcher.Invoke(DispatcherPriority.Normal, (Action)delegate
				{
					value.Width = System.Math.Max(value.Width, 1);
					value.Height = System.Math.Max(value.Height, 1);
					base.Width = value.Width;
					base.Height = value.Height;
				});
			}
		}

		public System.Drawing.Rectangle Bounds
		{
			get
			{
				return new System.Drawing.Rectangle(Position, Size);
			}
			set
			{
				// Position and Size each make their own dispatcher call, in this order.
				Position = value.Location;
				Size = value.Size;
			}
		}

		public int MinWidth
		{
			get
			{
				return (int)base.MinWidth;
			}
			set
			{
				base.MinWidth = value;
			}
		}

		public int MinHeight
		{
			get
			{
				return (int)base.MinHeight;
			}
			set
			{
				base.MinHeight = value;
			}
		}

		public bool DisableWidthResizing { get; set; }

		NativeWindowState INativeWindow.WindowState
		{
			get
			{
				if (layout != null)
				{
					// The WPF window that contains the layout element must itself implement
					// INativeWindow, or the cast throws.
					Window window = Window.GetWindow(((WPFLayout)Layout).FrameworkElement);
					if (window != null)
					{
						return ((INativeWindow)window).WindowState;
					}
				}
				return (NativeWindowState)base.WindowState;
			}
			set
			{
				// Only the control panel may maximize; any other window gets Normal instead.
				if (value == NativeWindowState.Maximized && this != ControlPanelWindow)
				{
					value = NativeWindowState.Normal;
				}
				if (!WindowIsInitialized)
				{
					return;
				}
				System.Drawing.Rectangle rectangle = System.Drawing.Rectangle.Empty;
				// When going from Maximized to Normal, the bounds tracked while Normal are
				// reapplied after the state change. For example, 100,100 800×600 is set again as
				// Bounds.
				if (base.WindowState == WindowState.Maximized && value == NativeWindowState.Normal)
				{
					rectangle = restoreBoundsNative;
				}
				base.WindowState = (WindowState)value;
				if (!rectangle.IsEmpty)
				{
					Bounds = rectangle;
				}
			}
		}

		public IClipboardManager ClipboardManager
		{
			get
			{
				return clipboardManager;
			}
		}

		public void BringToFront()
		{
			// Win32 SetWindowPos with HWND_TOP (0) and the flags SWP_NOSIZE|SWP_NOMOVE (3),
			// SWP_NOACTIVATE (0x10) and SWP_SHOWWINDOW (0x40). It raises the window in the z-order
			// without moving, resizing or activating it.
			WPFCreator.WinAPI.WinAPI.SetWindowPos(new WindowInteropHelper(this).Handle, 0, 0, 0, 0, 0, 3u | 0x10u | 0x40u);
		}

		void INativeWindow.Close(PluginClosingContext context)
		{
			// Calls made while a close is in progress, or after the window has closed, are
			// ignored.
			if (isClosing || isClosed)
			{
				return;
			}
			base.Dispatcher.Invoke(DispatcherPriority.Normal, (Action)delegate
			{
				CloseOrHideWindow(context);
			});
		}

		public IHTMLNativeControl CreateHTMLControl(string name)
		{
			NativeHTMLControl nativeHTMLControl = NativeHTMLControl.CreateNativeHTMLControl();
			nativeHTMLControl.Layout = new WPFLayout(nativeHTMLControl);
			content.Children.Add(nativeHTMLControl);
			return nativeHTMLControl;
		}

		public IRenderingNativeControl CreateRenderingControl(string name)
		{
			NativeRendererControlWPF nativeRendererControlWPF = new NativeRendererControlWPF();
			nativeRendererControlWPF.Layout = new WPFLayout(nativeRendererControlWPF);
			content.Children.Add(nativeRendererControlWPF);
			return nativeRendererControlWPF;
		}

		public virtual void Dispose()
		{
			// Set first, so activation handlers stop running before the browser is disposed on the
			// UI thread.
			startDisposing = true;
			if (Browser != null)
			{
				base.Dispatcher.Invoke((Action)delegate
				{
					((IDisposable)Browser).Dispose();
				});
			}
		}

		public void DoDragDrop(object[] data)
		{
			// Suppressed while the sticking strategy is in sizing mode, so a drag cannot start in
			// the middle of a resize.
			if (currentStickingStrategy == null || !currentStickingStrategy.InSizingMode)
			{
				System.Windows.DragDrop.DoDragDrop(this, data, DragDropEffects.All);
			}
		}

		public Guid GetWindowDesktopId()
		{
			try
			{
				// Any failure yields Guid.Empty.
				return VirtualDesktopManager.Instance.GetWindowDesktopId(new WindowInteropHelper(this).Handle);
			}
			catch
			{
				return Guid.Empty;
			}
		}

		public void Invoke(Action action)
		{
			try
			{
				// Blocks until the action has run on the UI thread; exceptions from the action are
				// swallowed.
				base.Dispatcher.Invoke(DispatcherPriority.Normal, action);
			}
			catch
			{
			}
		}

		public TResult InvokeAsync<TResult>(Func<TResult> callback)
		{
			try
			{
				// Waits for the result; any failure returns default(TResult), such as null or 0.
				return base.Dispatcher.InvokeAsync(callback, DispatcherPriority.Normal).Result;
			}
			catch
			{
				return default(TResult);
			}
		}

		public System.Drawing.Point PointToScreen(int x, int y)
		{
			Point pt = new Point(x, y);
			// The conversion runs on the UI thread while the caller blocks on Result. Fractional
			// screen coordinates are truncated.
			return base.Dispatcher.InvokeAsync(delegate
			{
				pt = PointToScreen(pt);
				return new System.Drawing.Point((int)pt.X, (int)pt.Y);
			}).Result;
		}

		public void Restore()
		{
		}

		/// <summary>
		/// Ignored in child mode. OwnerWindow records the owner plugin's window when it is a
		/// MitanoWPFWindow, and null otherwise.
		/// </summary>
		public void Show(IPlugin owner = null, bool noActivation = false)
		{
			if (childMode)
			{
				return;
			}
			OwnerWindow = (owner?.Window as MitanoWPFWindow);
			base.Dispatcher.Invoke(DispatcherPriority.Normal, (Action)delegate
			{
				// Without activation, ShowActivated is turned off only for the show and restored
				// afterwards; a maximized window is shown with its current setting.
				if (noActivation)
				{
					bool showActivated = base.ShowActivated;
					if (base.WindowState != WindowState.Maximized)
					{
						base.ShowActivated = false;
					}
					_ShowSync();
					if (base.WindowState != WindowState.Maximized)
					{
						base.ShowActivated = showActivated;
					}
				}
				else
				{
					_ShowSync();
				}
			});
		}

		public void ShowModal()
		{
			base.Dispatcher.Invoke(DispatcherPriority.Normal, (Action)delegate
			{
				// The window is hidden first because WPF's ShowDialog throws on a window that is
				// already visible.
				base.Hide();
				ShowDialog();
			});
		}

		public void StartMoving(System.Drawing.Point? offsetFromMousePosition = null)
		{
			if (childMode)
			{
				return;
			}
			// Deferred so the current input event finishes first. It acts only if the left button
			// is still down when it runs.
			base.Dispatcher.BeginInvoke((Action)delegate
			{
				if (System.Windows.Input.Mouse.LeftButton == MouseButtonState.Pressed)
				{
					// Mouse captures are released so the system move loop receives the mouse.
					foreach (UIElement child in content.Children)
					{
						child.ReleaseMouseCapture();
					}
					ReleaseMouseCapture();
					// An offset places the window so the cursor keeps that distance from its
					// top-left corner. For example, a cursor at 500,300 with an offset of 20,10
					// puts the window at 480,290.
					if (offsetFromMousePosition.HasValue)
					{
						base.Left = WPFMouse.Instance.Position.X - offsetFromMousePosition.Value.X;
						base.Top = WPFMouse.Instance.Position.Y - offsetFromMousePosition.Value.Y;
					}
					// WM_NCLBUTTONDOWN (161) with HTCAPTION (2) starts the system caption drag.
					// WndProc then sees this message and raises StartMovingWindow.
					WPFCreator.WinAPI.WinAPI.SendMessage(new WindowInteropHelper(this).Handle, 161u, 2u, 0u);
				}
			});
		}

		private void Caption_OnButtonClick(MitanoWPFWindowCaption arg1, NativeWindowCaptionButtonType arg2)
		{
			switch (arg2)
			{
			case NativeWindowCaptionButtonType.Action:
				this.OnActionButtonClick?.Invoke();
				break;
			case NativeWindowCaptionButtonType.FullScreen:
				this.OnFullScreenButtonClick?.Invoke();
				break;
			// Toggles between Maximized and Normal directly on WPF, so the INativeWindow rule that
			// only the control panel may maximize does not apply here.
			case NativeWindowCaptionButtonType.Maximize:
				if (base.WindowState == WindowState.Maximized)
				{
					base.WindowState = WindowState.Normal;
				}
				else
				{
					base.WindowState = WindowState.Maximized;
				}
				break;
			case NativeWindowCaptionButtonType.Hide:
				base.WindowState = WindowState.Minimized;
				break;
			case NativeWindowCaptionButtonType.Close:
				// UserInitiated lets HidingNative subscribers cancel the hide.
				CloseOrHideWindow(PluginClosingContext.UserInitiated);
				break;
			}
		}

		private void Caption_OnHoverButtonChanged(MitanoWPFWindowCaption arg1, NativeWindowCaptionButtonType arg2)
		{
			this.OnCaptionButtonHoveredChanged?.Invoke(arg2);
		}

		protected virtual void _ShowSync()
		{
			base.Show();
		}

		/// <summary>
		/// Destroy windows really close, which runs OnClosing with the stored context. Otherwise, a
		/// user-initiated close with HidingNative subscribers lets them cancel the hide. Every
		/// other case hides the window at once.
		/// </summary>
		internal virtual void CloseOrHideWindow(PluginClosingContext context = PluginClosingContext.Default)
		{
			closingContext = context;
			if (creationBehavior == CachingBehavior.Destroy)
			{
				base.Close();
			}
			else if (context == PluginClosingContext.UserInitiated && HidingNative != null)
			{
				NativeCancelEventArgs nativeCancelEventArgs = new NativeCancelEventArgs();
				HidingNative.InvokeSafely(nativeCancelEventArgs);
				if (!nativeCancelEventArgs.Cancel)
				{
					base.Hide();
				}
			}
			else
			{
				base.Hide();
			}
		}

		private void UpdateResizeMode()
		{
			if (Locked || ChildMode)
			{
				base.ResizeMode = ResizeMode.NoResize;
			}
			else
			{
				base.ResizeMode = (ResizeMode)originalResizeMode;
			}
		}

		protected override void OnClosed(EventArgs e)
		{
			// Marked first, so a ChildMode change during teardown only stores the flag. In child
			// mode the parent is reset; failures are ignored so that ClosedNative still fires.
			isClosed = true;
			try
			{
				if (ChildMode)
				{
					WPFCreator.WPFChromiumCreator.ResetParent(this);
				}
			}
			catch
			{
			}
			base.OnClosed(e);
			this.ClosedNative?.Invoke();
		}

		protected override void OnClosing(CancelEventArgs e)
		{
			// ClosingNative receives the context of the latest CloseOrHideWindow call and may
			// cancel. isClosing stays true only when the close goes ahead.
			isClosing = true;
			if (ClosingNative != null && !subProcessWasTerminated)
			{
				NativeCancelEventArgs nativeCancelEventArgs = new NativeCancelEventArgs(e.Cancel)
				{
					Context = closingContext
				};
				this.ClosingNative(nativeCancelEventArgs);
				e.Cancel = nativeCancelEventArgs.Cancel;
			}
			isClosing = !e.Cancel;
			// For CacheOnFirstShow an approved close becomes a hide: the close is cancelled, and
			// CloseOrHideWindow with the default context hides the window.
			if (!e.Cancel && creationBehavior == CachingBehavior.CacheOnFirstShow)
			{
				e.Cancel = true;
				CloseOrHideWindow();
			}
			base.OnClosing(e);
		}

		private void WPFWindow_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			OnVisibleChanged();
		}

		protected virtual void OnVisibleChanged()
		{
			this.VisibleChangedNative?.Invoke(this);
		}

		/// <summary>
		/// Returns the work area of the monitor nearest the window (MONITOR_DEFAULTTONEAREST, 2),
		/// either as an offset within that monitor or, with absoluteCoord, in screen coordinates.
		/// If no monitor is found, it returns an empty rectangle.
		/// </summary>
		private static System.Drawing.Rectangle ProcessWindowMaximizedPosition(IntPtr hwnd, bool absoluteCoord)
		{
			System.Drawing.Rectangle result = System.Drawing.Rectangle.Empty;
			IntPtr monitor = WPFCreator.WinAPI.WinAPI.MonitorFromWindow(hwnd, 2u);
			if (monitor == IntPtr.Zero)
			{
				return result;
			}
			WPFCreator.WinAPI.MONITORINFO monitorInfo = new WPFCreator.WinAPI.MONITORINFO();
			WPFCreator.WinAPI.WinAPI.GetMonitorInfo(monitor, monitorInfo);
			WPFCreator.WinAPI.RECT rcWork = monitorInfo.rcWork;
			WPFCreator.WinAPI.RECT rcMonitor = monitorInfo.rcMonitor;
			result.X = Math.Abs(rcWork.left - rcMonitor.left) + (absoluteCoord ? rcMonitor.left : 0);
			result.Y = Math.Abs(rcWork.top - rcMonitor.top) + (absoluteCoord ? rcMonitor.top : 0);
			result.Width = Math.Abs(rcWork.right - rcWork.left);
			result.Height = Math.Abs(rcWork.bottom - rcWork.top);
			// When the control panel shares the virtual desktop and the monitor, the area starts
			// below it. For example, a work area of 0,0 1920×1040 with a panel 60 units high gives
			// 0,60 1920×980; a minimized panel contributes its restore-bounds height.
			if (ControlPanelWindow == null || ControlPanelWindow.GetWindowDesktopId() != VirtualDesktopManager.Instance.GetWindowDesktopId(hwnd))
			{
				return result;
			}
			if (WPFCreator.WinAPI.WinAPI.MonitorFromWindow(new WindowInteropHelper(ControlPanelWindow).Handle, 2u) != monitor)
			{
				return result;
			}
			System.Drawing.Rectangle controlPanelBounds = new System.Drawing.Rectangle(System.Drawing.Point.Empty, ControlPanelWindow.Size);
			if (ControlPanelWindow.WindowState == WindowState.Minimized)
			{
				controlPanelBounds = ControlPanelWindow.RestoreBoundsNative;
			}
			result.Y += controlPanelBounds.Height;
			result.Height -= controlPanelBounds.Height;
			return result;
		}

		/// <summary>
		/// Fills the WM_GETMINMAXINFO structure read from lParam and writes it back. A maximized
		/// window then covers the monitor-relative area from ProcessWindowMaximizedPosition, and
		/// the user cannot drag it smaller than MinWidth×MinHeight.
		/// </summary>
		private static void WmGetMinMaxInfo(IntPtr hwnd, IntPtr lParam, int minW, int minH)
		{
			WPFCreator.WinAPI.MINMAXINFO minmaxinfo = (WPFCreator.WinAPI.MINMAXINFO)Marshal.PtrToStructure(lParam, typeof(WPFCreator.WinAPI.MINMAXINFO));
			System.Drawing.Rectangle rectangle = ProcessWindowMaximizedPosition(hwnd, false);
			minmaxinfo.ptMaxPosition.x = rectangle.Left;
			minmaxinfo.ptMaxPosition.y = rectangle.Top;
			minmaxinfo.ptMaxSize.x = rectangle.Width;
			minmaxinfo.ptMaxSize.y = rectangle.Height;
			minmaxinfo.ptMinTrackSize.x = minW;
			minmaxinfo.ptMinTrackSize.y = minH;
			Marshal.StructureToPtr(minmaxinfo, lParam, fDeleteOld: true);
		}

		/// <summary>
		/// Copies a parent MitanoWPFWindow's state into the cache that IsDisplayed reads; other
		/// senders are ignored.
		/// </summary>
		internal void OnParentWindowStateChanged(object sender, EventArgs e)
		{
			if (sender is MitanoWPFWindow parentWindow)
			{
				windowsStateCached = parentWindow.WindowState;
			}
		}

		internal void OnParentWindowClosed(object sender, EventArgs e)
		{
			base.Close();
		}

		/// <summary>
		/// Skipped once disposing has started. Activation runs the focus processor, raises
		/// ActivatedNative and switches the outer border to its focused color.
		/// </summary>
		protected override void OnActivated(EventArgs e)
		{
			if (!startDisposing)
			{
				base.OnActivated(e);
				WPFWindowFocusProcessing.Instance.Process(this);
				this.ActivatedNative?.Invoke();
				FocusedForBorders = true;
			}
		}

		protected override void OnDeactivated(EventArgs e)
		{
			if (!startDisposing)
			{
				base.OnDeactivated(e);
				// Clearing the key states means keys released while another window had focus are
				// not counted as repeats when focus returns.
				repeatedKeyState.Clear();
				this.DeactivatedNative?.Invoke(this);
				FocusedForBorders = false;
			}
		}

		protected override void OnLocationChanged(EventArgs e)
		{
			// Only Normal positions are recorded, so restore bounds keep the last position that
			// was neither maximized nor minimized.
			if (base.WindowState == WindowState.Normal)
			{
				restoreBoundsNative.X = (int)base.Left;
				restoreBoundsNative.Y = (int)base.Top;
			}
			this.LocationChangedNative?.Invoke(this);
			base.OnLocationChanged(e);
		}

		protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
		{
			base.OnRenderSizeChanged(sizeInfo);
			// Truncated to whole units; when the window is not hosted, this is also what Size
			// returns.
			System.Drawing.Size size = new System.Drawing.Size((int)sizeInfo.NewSize.Width, (int)sizeInfo.NewSize.Height);
			lastSizeByEvent = size;
			if (base.WindowState == WindowState.Normal)
			{
				restoreBoundsNative.Size = size;
			}
			this.Resize?.Invoke(size);
		}

		private void MouseDownOnDraggableElement()
		{
			// Dragging a draggable page element moves only the control panel.
			if (this == ControlPanelWindow)
			{
				StartMoving();
			}
		}

		protected override void OnPreviewKeyDown(KeyEventArgs e)
		{
			// In child mode Alt+F4 closes the owner window, if there is one. A locked window
			// swallows Alt+F4.
			if (e.Key == Key.System && e.SystemKey == Key.F4 && childMode)
			{
				Window owner = base.Owner;
				owner?.Close();
			}
			else if (Locked && e.Key == Key.System && e.SystemKey == Key.F4)
			{
				e.Handled = true;
			}
			else if ((System.Windows.Input.Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control && (System.Windows.Input.Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift && e.Key == Key.I)
			{
				NativeHTMLControl nativeHTMLControl = (Browser ?? content.Children.OfType<IHTMLNativeControl>().FirstOrDefault()) as NativeHTMLControl;
				if (nativeHTMLControl != null)
				{
					CefSharp.WebBrowserExtensions.ShowDevTools(nativeHTMLControl);
				}
			}
			else if (e.Key == Key.Up || e.Key == Key.Down || e.Key == Key.Left || e.Key == Key.Right)
			{
				// Arrow keys are offered to NativeKeyDown during the preview pass, before child
				// controls get them, and always with isRepeated false. Keys that subscribers
				// handle go no further.
				if (ProcessKeyDown(e.Key.ToNative(), false))
				{
					e.Handled = true;
				}
			}
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			// Alt combinations arrive as Key.System, with the real key in SystemKey. A key already
			// marked down is reported as repeated: the first press gives false, and later
			// auto-repeats give true until KeyUp.
			Key key = (e.Key == Key.System) ? e.SystemKey : e.Key;
			repeatedKeyState.TryGetValue(key, out bool isRepeated);
			repeatedKeyState[key] = true;
			base.OnKeyDown(e);
			if (ProcessKeyDown(key.ToNative(), isRepeated))
			{
				e.Handled = true;
			}
			// Alt on its own, and any key pressed with only Alt held, are marked handled whatever
			// the subscribers decide, so WPF does not act on them further.
			if (e.Key == Key.System && (e.SystemKey == Key.LeftAlt || e.SystemKey == Key.RightAlt))
			{
				e.Handled = true;
			}
			if (System.Windows.Input.Keyboard.Modifiers == ModifierKeys.Alt)
			{
				e.Handled = true;
			}
		}

		protected override void OnKeyUp(KeyEventArgs e)
		{
			Key key = (e.Key == Key.System) ? e.SystemKey : e.Key;
			repeatedKeyState[key] = false;
			base.OnKeyUp(e);
			if (ProcessKeyUp(key.ToNative()))
			{
				e.Handled = true;
			}
		}

		internal bool ProcessKeyDown(NativeKey key, bool isRepeated)
		{
			// Subscribers set Handled on these shared args. Modifiers are read at the moment of
			// the call.
			NativeKeyEventArgs nativeKeyEventArgs = new NativeKeyEventArgs(key, System.Windows.Input.Keyboard.Modifiers.ToNative())
			{
				IsRepeated = isRepeated
			};
			this.NativeKeyDown?.Invoke(nativeKeyEventArgs);
			return nativeKeyEventArgs.Handled;
		}

		internal bool ProcessKeyUp(NativeKey key)
		{
			NativeKeyEventArgs nativeKeyEventArgs = new NativeKeyEventArgs(key, System.Windows.Input.Keyboard.Modifiers.ToNative());
			this.NativeKeyUp?.Invoke(nativeKeyEventArgs);
			return nativeKeyEventArgs.Handled;
		}

		protected override void OnDrop(DragEventArgs e)
		{
			base.OnDrop(e);
			// Only object[] payloads are forwarded. The first item becomes the main data and the
			// rest go, in order, into restData: for example, [a, b, c] gives a and [b, c]. The
			// drop point is converted to screen coordinates and truncated.
			object[] array = e.Data.GetData(typeof(object[])) as object[];
			if (array == null || array.Length == 0)
			{
				return;
			}
			Point position = e.GetPosition(this);
			position = PointToScreen(position);
			object data = array[0];
			object[] restData = new object[array.Length - 1];
			for (int i = 1; i < array.Length; i++)
			{
				restData[i - 1] = array[i];
			}
			this.OnDropNative?.Invoke(new NativeDragEventArgs(data, restData, new System.Drawing.Point((int)position.X, (int)position.Y)));
		}

		protected override void OnPreviewDragOver(DragEventArgs e)
		{
			base.OnPreviewDragOver(e);
			// Same split as in OnDrop; a missing or empty payload shows the no-drop effect.
			// Subscribers decide both the effect and whether the event counts as handled.
			object[] array = e.Data.GetData(typeof(object[])) as object[];
			if (array == null || array.Length == 0)
			{
				e.Effects = DragDropEffects.None;
				return;
			}
			Point position = e.GetPosition(this);
			position = PointToScreen(position);
			object data = array[0];
			object[] restData = new object[array.Length - 1];
			for (int i = 1; i < array.Length; i++)
			{
				restData[i - 1] = array[i];
			}
			NativeDragEventArgs nativeDragEventArgs = new NativeDragEventArgs((NativeDragDropEffects)e.Effects, data, restData, new System.Drawing.Point((int)position.X, (int)position.Y));
			this.OnDragOverNative?.Invoke(nativeDragEventArgs);
			e.Effects = (DragDropEffects)nativeDragEventArgs.Effects;
			e.Handled = nativeDragEventArgs.Handled;
		}

		private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			switch (msg)
			{
			// WM_SETCURSOR (32): when width resizing is off, the left and right edge hit codes
			// (10, 11) keep the arrow cursor instead of showing a resize cursor.
			case 32:
				if (DisableWidthResizing)
				{
					int hitTestCode = lParam.ToInt32() & 0xFFFF;
					if (hitTestCode == 10 || hitTestCode == 11)
					{
						base.Cursor = System.Windows.Input.Cursors.Arrow;
						handled = true;
					}
				}
				break;
			// WM_NCLBUTTONDOWN (161) on the caption (2) starts a move unless the press lands on a
			// caption button. lParam holds screen coordinates as signed 16-bit words, which can be
			// negative on monitors left of or above the primary one.
			case 161:
				if ((int)wParam == 2)
				{
					try
					{
						Point p = PointFromScreen(new Point((short)WPFCreator.WinAPI.Bit.LoWord((int)lParam), (short)WPFCreator.WinAPI.Bit.HiWord((int)lParam)));
						if (caption == null || caption.HitTest(p) == NativeWindowCaptionButtonType.None)
						{
							this.StartMovingWindow?.Invoke(this);
							isResizingNow = true;
						}
					}
					catch
					{
					}
				}
				// With width resizing off, presses on the left and right edges and on all four
				// corners (10, 11, 13, 14, 16, 17) are swallowed; the top and bottom edges still
				// resize.
				if (DisableWidthResizing && ((int)wParam == 11 || (int)wParam == 14 || (int)wParam == 17 || (int)wParam == 10 || (int)wParam == 13 || (int)wParam == 16))
				{
					handled = true;
				}
				break;
			// WM_NCLBUTTONUP (163) ends a move only if one was started here.
			case 163:
				if (DisableWidthResizing)
				{
					handled = true;
				}
				if (isResizingNow)
				{
					isResizingNow = false;
					this.EndMovingWindow?.Invoke(this);
				}
				break;
			// WM_EXITSIZEMOVE (562) raises EndMovingWindow whether or not a move was flagged.
			case 562:
				isResizingNow = false;
				this.EndMovingWindow?.Invoke(this);
				break;
			// WM_GETMINMAXINFO (36) is answered entirely here.
			case 36:
				WmGetMinMaxInfo(hwnd, lParam, MinWidth, MinHeight);
				handled = true;
				break;
			}
			// Zero is returned in every case; only handled decides whether WPF keeps processing
			// the message.
			return IntPtr.Zero;
		}

		private void ControlPanelWindow_StateChanged(object sender, EventArgs e)
		{
			try
			{
				Window window = (Window)sender;
				// When the control panel goes from Normal to Minimized, each maximized window it
				// owns remembers Maximized, so OnStateChanged can restore that state on its next
				// change.
				if (window.WindowState == WindowState.Minimized && controlCenterPreviousWindowState == WindowState.Normal)
				{
					Window[] ownedWindows = window.OwnedWindows.OfType<Window>().ToArray();
					foreach (Window ownedWindow in ownedWindows)
					{
						if (ownedWindow is MitanoWPFWindow { WindowState: WindowState.Maximized } mitanoWPFWindow)
						{
							mitanoWPFWindow.rememberedState = ownedWindow.WindowState;
						}
					}
				}
				controlCenterPreviousWindowState = window.WindowState;
			}
			catch
			{
			}
		}

		protected override void OnStateChanged(EventArgs e)
		{
			// A window marked by the control panel handler snaps back to its remembered state on
			// its first differing change, without raising WindowStateChanged, and then forgets
			// that state.
			if (rememberedState.HasValue && base.WindowState != rememberedState.Value)
			{
				base.WindowState = rememberedState.Value;
				windowsStateCached = base.WindowState;
				rememberedState = null;
			}
			else
			{
				base.OnStateChanged(e);
				windowsStateCached = base.WindowState;
				this.WindowStateChanged?.Invoke();
			}
		}

		public System.Drawing.Color BorderExternalColor
		{
			get
			{
				return borderExternalColor;
			}
			set
			{
				borderExternalColor = value;
				UpdateBorderColors();
			}
		}

		public System.Drawing.Color BorderExternalFocusedColor
		{
			get
			{
				return borderExternalFocusedColor;
			}
			set
			{
				borderExternalFocusedColor = value;
				UpdateBorderColors();
			}
		}

		public System.Drawing.Color BorderInternalColor
		{
			get
			{
				return borderInternalColor;
			}
			set
			{
				borderInternalColor = value;
				UpdateBorderColors();
			}
		}

		private bool FocusedForBorders
		{
			get
			{
				return focusedForBorders;
			}
			set
			{
				focusedForBorders = value;
				UpdateBorderColors();
			}
		}

		/// <summary>
		/// The outer line uses the focused color while the window is active; the inner line always
		/// uses the internal color.
		/// </summary>
		private void UpdateBorderColors()
		{
			if (windowBorderExternal != null)
			{
				windowBorderExternal.BorderBrush = new SolidColorBrush(focusedForBorders ? System.Windows.Media.Color.FromArgb(borderExternalFocusedColor.A, borderExternalFocusedColor.R, borderExternalFocusedColor.G, borderExternalFocusedColor.B) : System.Windows.Media.Color.FromArgb(borderExternalColor.A, borderExternalColor.R, borderExternalColor.G, borderExternalColor.B));
			}
			if (windowBorderInternal != null)
			{
				windowBorderInternal.BorderBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(BorderInternalColor.A, BorderInternalColor.R, BorderInternalColor.G, BorderInternalColor.B));
			}
		}

		/// <summary>
		/// Two 1-unit lines nested by margin, the outer inset by 1 and the inner by 2. The red
		/// brush is replaced at once, through FocusedForBorders, by the configured colors.
		/// </summary>
		private void InitializeWindowBorder()
		{
			windowBorderExternal = new Border
			{
				BorderThickness = new Thickness(1.0),
				Margin = new Thickness(1.0),
				BorderBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(255, 0, 0))
			};
			content.Children.Add(windowBorderExternal);
			windowBorderInternal = new Border
			{
				BorderThickness = new Thickness(1.0),
				Margin = new Thickness(2.0),
				BorderBrush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(255, 0, 0))
			};
			content.Children.Add(windowBorderInternal);
			FocusedForBorders = false;
		}

		/// <summary>
		/// A 5-unit strip: a horizontal splitter stretches across and is centered vertically, and a
		/// vertical splitter the other way round.
		/// </summary>
		public INativeControl CreateSplitterControl(NativeSplitterType splitterType)
		{
			NativeSplitterControl nativeSplitterControl = new NativeSplitterControl();
			nativeSplitterControl.Layout = new WPFLayout(nativeSplitterControl);
			if (splitterType == NativeSplitterType.Horizontal)
			{
				nativeSplitterControl.HorizontalAlignment = HorizontalAlignment.Stretch;
				nativeSplitterControl.VerticalAlignment = VerticalAlignment.Center;
				nativeSplitterControl.Height = 5.0;
			}
			else
			{
				nativeSplitterControl.HorizontalAlignment = HorizontalAlignment.Center;
				nativeSplitterControl.VerticalAlignment = VerticalAlignment.Stretch;
				nativeSplitterControl.Width = 5.0;
			}
			content.Children.Add(nativeSplitterControl);
			return nativeSplitterControl;
		}

		public void ReinitializeGridStructure(NativeGridDefinition gridDefinition)
		{
			// Null leaves the grid unchanged. Rows are auto or star-sized by Size; columns are
			// auto, pixel (Absolute) or star; every sized track keeps at least 1 unit. For
			// example, rows [auto, 2, 1] give Auto, 2*, 1*, so the second row takes two thirds of
			// the remaining height.
			if (gridDefinition == null)
			{
				return;
			}
			content.RowDefinitions.Clear();
			for (int i = 0; i < gridDefinition.Rows.Count; i++)
			{
				if (gridDefinition.Rows[i].AutoSize)
				{
					content.RowDefinitions.Add(new RowDefinition
					{
						Height = GridLength.Auto
					});
				}
				else
				{
					content.RowDefinitions.Add(new RowDefinition
					{
						MinHeight = 1.0,
						Height = new GridLength(gridDefinition.Rows[i].Size, GridUnitType.Star)
					});
				}
			}
			content.ColumnDefinitions.Clear();
			for (int j = 0; j < gridDefinition.Columns.Count; j++)
			{
				if (gridDefinition.Columns[j].AutoSize)
				{
					content.ColumnDefinitions.Add(new ColumnDefinition
					{
						Width = GridLength.Auto
					});
				}
				else
				{
					content.ColumnDefinitions.Add(new ColumnDefinition
					{
						MinWidth = 1.0,
						Width = new GridLength(gridDefinition.Columns[j].Size, (gridDefinition.Columns[j].SizeType == NativeGridItemDefinitionSizeType.Absolute) ? GridUnitType.Pixel : GridUnitType.Star)
					});
				}
			}
			// The frame borders are stretched over all rows and columns so they still enclose the
			// whole grid after its structure changes.
			UIElement[] children = new UIElement[content.Children.Count];
			content.Children.CopyTo(children, 0);
			UIElement[] borders = children.Where((UIElement e) => e is Border).ToArray();
			foreach (UIElement border in borders)
			{
				border.SetValue(Grid.ColumnSpanProperty, content.ColumnDefinitions.Count);
				border.SetValue(Grid.RowSpanProperty, content.RowDefinitions.Count);
			}
		}

		/// <summary>
		/// Only rows are described. Size holds the rendered height rounded to whole units, not the
		/// star weight, so it is 0 before layout.
		/// </summary>
		public NativeGridDefinition GetGridStructure()
		{
			NativeGridDefinition nativeGridDefinition = new NativeGridDefinition();
			nativeGridDefinition.Rows = new List<NativeGridItemDefinitionDefinition>();
			for (int i = 0; i < content.RowDefinitions.Count; i++)
			{
				nativeGridDefinition.Rows.Add(new NativeGridItemDefinitionDefinition(autoSize: false, 100)
				{
					AutoSize = (content.RowDefinitions[i].Height == GridLength.Auto),
					Size = (int)System.Math.Round(content.RowDefinitions[i].ActualHeight)
				});
			}
			return nativeGridDefinition;
		}

		public double GetColumnWidthByIndex(int columnIndex)
		{
			// Indexes at or beyond the column count give NaN; other indexes return the rendered
			// width.
			if (content.ColumnDefinitions.Count > columnIndex)
			{
				return content.ColumnDefinitions[columnIndex].ActualWidth;
			}
			return double.NaN;
		}

		public virtual void OnThemeChanged()
		{
			try
			{
				// A transparent window gets a transparent background; every other window takes the
				// selected theme's window color. Only control hosts take the border colors from
				// the theme.
				if (base.AllowsTransparency)
				{
					BackColor = System.Drawing.Color.Transparent;
				}
				else
				{
					BackColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WindowBackColor;
				}
				if (browserUsageType == BrowserUsageType.Control)
				{
					BorderExternalColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WindowExternalBorderColor;
					// The focused color takes the theme color with alpha set to 150 of 255, so it
					// is partly transparent.
					BorderExternalFocusedColor = System.Drawing.Color.FromArgb(150, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WindowFocusedBorderColor);
					BorderInternalColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WindowInternalBorderColor;
				}
			}
			catch
			{
			}
			// Children are notified one by one, so a child that throws does not stop the rest.
			foreach (object child in content.Children)
			{
				if (child is IThemeChanged themeChanged)
				{
					try
					{
						themeChanged.OnThemeChanged();
					}
					catch
					{
					}
				}
			}
		}

		/// <summary>
		/// Maps each letter to the virtual-key code of the key that types it on the current
		/// thread's keyboard layout (GetKeyboardLayout(0)). Letter key codes equal the uppercase
		/// Latin letters, so a letter on the A key becomes 'A' and then 'a'; non-letters pass
		/// through unchanged. Null or empty input, a letter no key produces (-1), or any exception
		/// gives null.
		/// </summary>
		public string ConvertInputLanguageToEn(string originalString)
		{
			if (string.IsNullOrEmpty(originalString))
			{
				return null;
			}
			try
			{
				originalString = originalString.ToLower();
				StringBuilder stringBuilder = new StringBuilder();
				for (int i = 0; i < originalString.Length; i++)
				{
					if (!char.IsLetter(originalString[i]))
					{
						stringBuilder.Append(originalString[i]);
						continue;
					}
					IntPtr keyboardLayout = WPFCreator.WinAPI.WinAPI.GetKeyboardLayout(0);
					int virtualKey = WPFCreator.WinAPI.WinAPI.VkKeyScanEx(originalString[i], keyboardLayout);
					if (virtualKey == -1)
					{
						return null;
					}
					stringBuilder.Append((char)virtualKey);
				}
				return stringBuilder.ToString().ToLower();
			}
			catch
			{
				return null;
			}
		}

		void INativeWindow.Hide()
		{
			// Calls WPF's Hide directly, so HidingNative is not raised.
			Hide();
		}

		bool INativeControl.IsEnabled
		{
			get => base.IsEnabled;
			set
			{
				base.IsEnabled = value;
			}
		}
	}
}
