/*
 * Moves a plugin's visuals out of its hosting window into a borderless window sized to the screen
 * under the mouse pointer, and puts them back when that window closes. The constructor detaches
 * either the plugin window's whole content grid (no layout) or the layout's element from its
 * parent grid, and fills the vacated window with a placeholder from CreateTemporalContent;
 * clicking the placeholder closes this window. While open, key presses are forwarded to the plugin
 * window. OnClosed reverses the move, hands windows owned by this one to the control panel window,
 * and clears the plugin's full-screen flag.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shell;
using System.Windows.Interop;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using WPFChromiumCreator;

namespace WPFCreator
{
    internal sealed class FullScreenWindow : Window
    {
        /// <summary>
        /// Reset to null in OnClosed.
        /// </summary>
        public static FullScreenWindow Instance;

        /// <summary>
        /// Captured in the constructor so OnClosed can undo the content move.
        /// </summary>
        private readonly MitanoWPFWindow restoreWindow;
        /// <summary>
        /// These three are set only on the layout path: the window hosting the layout element, the
        /// grid the element was removed from, and that window's original content.
        /// </summary>
        private readonly MitanoWPFWindow restoreParentWindow;
        private readonly FrameworkElement restoreParentElement;
        private readonly FrameworkElement restoreParentWindowContent;
        /// <summary>
        /// Its FullScreenMode is set true in the constructor and false at the very end of OnClosed.
        /// </summary>
        private readonly IPlugin restorePlugin;

        public FullScreenWindow(IPlugin plugin)
        {
            // The cast throws InvalidCastException if the plugin window is not a MitanoWPFWindow.
            var window = (MitanoWPFWindow)plugin.Window;

            WindowStyle = WindowStyle.None;

            WindowStartupLocation = WindowStartupLocation.Manual;

            // An owned window stays above its owner and minimizes with it.
            Owner = MitanoWPFWindow.ControlPanelWindow;

            // Takes the first screen whose bounds contain the pointer, so full screen opens on the
            // monitor in use; if the pointer lies outside every screen's bounds, the primary
            // screen is used.
            var activeScreen = WPFScreen.Instance.AllScreens.FirstOrDefault(scr => scr.Bounds.Contains(WPFMouse.Instance.Position))
                              ?? WPFScreen.Instance.PrimaryScreen;

            // With Manual startup location these bounds decide where the window appears;
            // OnSourceInitialized then maximizes it on that screen.
            Left = activeScreen.Bounds.X;
            Top = activeScreen.Bounds.Y;
            Width = activeScreen.Bounds.Width;
            Height = activeScreen.Bounds.Height;

            Title = $"Fullscreen mode for {plugin.Window.Text}";

            // A zero caption height leaves no draggable title strip, so content reaches the top
            // edge.
            WindowChrome windowChrome = new WindowChrome { CaptionHeight = 0 };
            WindowChrome.SetWindowChrome(this, windowChrome);

            restoreWindow = window;
            restorePlugin = plugin;
            restorePlugin.FullScreenMode = true;

            // Without a layout the plugin owns the whole window content, so the grid is moved as
            // one unit.
            if (window.Layout == null)
            {
                var restoreContent = (Grid)window.Content;

                // The window's content is replaced first because a WPF element can have only one
                // logical parent; the placeholder tells the user where the panel went.
                window.Content = CreateTemporalContent();

                Content = restoreContent;
            }
            else
            {
                // With a layout only its element moves; the parent is cast to Grid below, so a
                // non-Grid parent throws.
                var restoreElement = ((WPFLayout)window.Layout).FrameworkElement;
                restoreParentElement = restoreElement.Parent as FrameworkElement;
                restoreParentWindow = Window.GetWindow(restoreElement) as MitanoWPFWindow;
                var grid = (Grid)restoreParentElement;
                // Removing the element from its grid frees it to become this window's content.
                grid.Children.Remove(restoreElement);

                var temboralWindowContent = CreateTemporalContent();
                // The host window's entire content is swapped for the placeholder and kept for
                // OnClosed.
                restoreParentWindowContent = restoreParentWindow.Content as FrameworkElement;
                restoreParentWindow.Content = temboralWindowContent;

                Content = restoreElement;
            }
        }

        /// <summary>
        /// Builds the placeholder: two 50* rows, so each gets half the height, with the info label
        /// bottom-aligned in the top row and the exit prompt top-aligned in the bottom row, so both
        /// lines meet at the middle, framed by an accent-colored border spanning both rows with a
        /// 10-unit margin. Colors come from the theme selected at call time.
        /// </summary>
        private Grid CreateTemporalContent()
        {
            ITheme theme = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme;

            var rtContainer = new Grid();
            rtContainer.RowDefinitions.Clear();

            rtContainer.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50, GridUnitType.Star) });
            rtContainer.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50, GridUnitType.Star) });

            // A mouse button press here closes the full-screen window, which runs the restore in
            // OnClosed.
            rtContainer.MouseDown += Grid_MouseDown;

            Label lbl1 = new Label()
            {
                Foreground = WPFChromiumCreator.GetBrush(theme.SecondaryTextColor),
                FontSize = 12,
                Content = "Panel is currently in Fullscreen mode",
                HorizontalContentAlignment = HorizontalAlignment.Center,
                VerticalContentAlignment = VerticalAlignment.Bottom
            };

            lbl1.SetValue(Grid.RowProperty, 0);
            lbl1.SetValue(Grid.ColumnProperty, 0);
            rtContainer.Children.Add(lbl1);


            var lbl2 = new Label()
            {
                Foreground = WPFChromiumCreator.GetBrush(theme.PrimaryTextColor),
                FontSize = 12,
                Content = "CLICK HERE TO EXIT FULLSCREEN MODE",
                HorizontalContentAlignment = HorizontalAlignment.Center,
                VerticalContentAlignment = VerticalAlignment.Top
            };

            lbl2.SetValue(Grid.RowProperty, 1);
            lbl2.SetValue(Grid.ColumnProperty, 0);
            rtContainer.Children.Add(lbl2);

            var border = new System.Windows.Controls.Border
            {
                BorderBrush = WPFChromiumCreator.GetBrush(theme.AccentColor),
                BorderThickness = new Thickness(1, 1, 1, 1),
                Margin = new Thickness(10)
            };
            // Spanning both rows makes the border frame the whole placeholder rather than one
            // half.
            border.SetValue(Grid.RowSpanProperty, 2);
            rtContainer.Children.Add(border);

            return rtContainer;
        }

        private void Grid_MouseDown(object sender, MouseButtonEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Keys go to the plugin window as native codes, so its shortcuts still work in full
        /// screen; Key.System is unwrapped to SystemKey so Alt combinations report the real key.
        /// Marking the event handled stops WPF's own key processing.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (restoreWindow != null)
            {
                restoreWindow.ProcessKeyDown((e.Key == Key.System ? e.SystemKey : e.Key).ToNative(), false);

                e.Handled = true;
            }
            else
                base.OnKeyDown(e);
        }

        /// <summary>
        /// Mirrors OnKeyDown for releases, so the plugin window sees matching down and up events.
        /// </summary>
        protected override void OnKeyUp(KeyEventArgs e)
        {
            if (restoreWindow != null)
            {
                restoreWindow.ProcessKeyUp((e.Key == Key.System ? e.SystemKey : e.Key).ToNative());

                e.Handled = true;
            }
            else
                base.OnKeyUp(e);
        }

        protected override void OnClosed(EventArgs e)
        {
            try
            {
                // restore restorePlugin visual tree to initial state
                if (restoreWindow != null)
                {
                    // Setting Content to null detaches the element before it is handed back to its
                    // original parent.
                    var restoreContent = (FrameworkElement)Content;
                    Content = null;

                    // The branch is chosen by Layout at close time, which matches the
                    // constructor's branch when that state is unchanged.
                    if (restoreWindow.Layout == null)
                        restoreWindow.Content = restoreContent;
                    else
                    {
                        restoreParentWindow.Content = restoreParentWindowContent;

                        var restoreParentElement = (Grid)this.restoreParentElement;
                        // Children.Add appends, so the element ends up last in the grid's child
                        // order, not at its former index.
                        restoreParentElement.Children.Add(restoreContent);
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged, not thrown, so owner reassignment and the flag reset below
                // still run.
                Core.Instance.Loggers.Log(ex);
            }

            // renew connection between owner / owned windows
            try
            {
                // Windows owned by this one are moved to the control panel window so they keep an
                // owner once this window is gone.
                foreach (Window window in System.Windows.Application.Current.Windows)
                {
                    if (window.Owner == this)
                        window.Owner = (Window)MitanoWPFWindow.ControlPanelWindow;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            base.OnClosed(e);

            // Cleared last, after the visual tree and owners have been restored.
            Instance = null;
            restorePlugin.FullScreenMode = false;
        }

        /// <summary>
        /// The HwndSource exists only from this point, so software rendering is set here;
        /// maximizing then fills the screen chosen in the constructor, since Left and Top already
        /// place the window there.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            if (WPFChromiumCreator.useSoftwareRenderMode)
            {
                var hwndSource = PresentationSource.FromVisual(this) as HwndSource;
                if (hwndSource != null)
                {
                    hwndSource.CompositionTarget.RenderMode = System.Windows.Interop.RenderMode.SoftwareOnly;
                }
            }

            WindowState = WindowState.Maximized;
        }
    }
}
