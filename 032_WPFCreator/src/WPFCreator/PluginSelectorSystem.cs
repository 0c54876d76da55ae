using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;
using Brush = System.Windows.Media.Brush;
using Brushes = System.Windows.Media.Brushes;
using Color = System.Windows.Media.Color;
using FlowDirection = System.Windows.FlowDirection;
using Pen = System.Windows.Media.Pen;
using Point = System.Windows.Point;
using Rectangle = System.Windows.Shapes.Rectangle;
using Size = System.Windows.Size;

namespace WPFCreator
{
    /// <summary>
    /// Is used to show and control the binding and selection mechanism for WPF plugins.
    /// </summary>
    internal sealed class PluginSelectorSystem : Window
    {
        /// <summary>
        /// Shows whether the plugin selector window is already open.
        /// </summary>
        private static bool alreadyHavePluginSelector;

        /// <summary>
        /// Plugin holders containing selection mark and location.
        /// </summary>
        private readonly List<IPLuginHolder> pluginHolders;

        /// <summary>
        /// List of plugins to select.
        /// </summary>
        private readonly List<IPlugin> listplugins;

        /// <summary>
        /// Plugin which had started the selection process (usually plugin header "Manage bind" button was clicked).
        /// </summary>
        private readonly IPlugin initiator;

        /// <summary>
        /// Container for main visual controls.
        /// </summary>
        private readonly Grid content;

        /// <summary>
        /// Bind/Ok button appearing when draw rectangle is visible.
        /// </summary>
        private readonly Button okButton;

        /// <summary>
        /// Cancel button appearing when draw rectangle is visible.
        /// </summary>
        private readonly Button cancelButton;

        /// <summary>
        /// Union selection rectangle represented as Wpf rectangle.
        /// </summary>
        private readonly Rectangle unionRectWPF;

        /// <summary>
        /// true if selection is empty, false otherwise.
        /// </summary>
        private bool emptySelection;

        /// <summary>
        /// Union selection rectangle.
        /// </summary>
        private System.Drawing.Rectangle unionRect;

        /// <summary>
        /// Green poluline appearing when mouse button is pressed.
        /// </summary>
        private readonly Polyline selectionPolyline;

        /// <summary>
        /// Set of points for selectionPolyline can web watched in debug.
        /// </summary>
        private readonly PointCollection selectionPolylinePoints;

        /// <summary>
        /// Indicates mous down position. If value is not null indicates that mouse is down, otherwise - mouse is up.
        /// </summary>
        private Point? mouseDownPoint;

        /// <summary>
        /// Amount of plugins selected.
        /// </summary>
        private int amountOfSelectedPlugins;

        /// <summary>
        /// Font for error comment if Bind action cannot be applied.
        /// </summary>
        private readonly Typeface bindCommentFont;

        private enum BindState
        {
            Ok,
            NotEnoughPlugins,
            HasIntersection
        }

        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr GetWindow(IntPtr hWnd, GetWindow_Cmd uCmd);

        private enum GetWindow_Cmd : uint
        {
            GW_HWNDFIRST = 0,
            GW_HWNDLAST = 1,
            GW_HWNDNEXT = 2,
            GW_HWNDPREV = 3,
            GW_OWNER = 4,
            GW_CHILD = 5,
            GW_ENABLEDPOPUP = 6
        }

        public List<IPlugin> SelectedPlugins => pluginHolders.FindAll(x => x.Selected).ConvertAll(item => item.Plugin);

        private BindState BindStatus
        {
            get
            {
                if (amountOfSelectedPlugins < 2)
                    return BindState.NotEnoughPlugins;

                return SelectedPluginsHasIntersection ? BindState.HasIntersection : BindState.Ok;
            }
        }

        private bool SelectedPluginsHasIntersection
        {
            get
            {
                List<IPLuginHolder> selectedPlugins = pluginHolders.FindAll(p => p.Selected);
                // Compares every selected pair, both ways round, and stops at the first real
                // overlap.
                for (int i = 0; i < selectedPlugins.Count; i++)
                {
                    bool were_intersection = selectedPlugins.Any(p =>
                    {
                        if (selectedPlugins[i] != p)
                        {
                            Rect intersect_rect = p.Rect;
                            intersect_rect.Intersect(selectedPlugins[i].Rect);
                            // Overlaps of 1 unit or less in either direction are tolerated, so
                            // panels that merely touch or round to a shared edge are not counted
                            // as intersecting.
                            return intersect_rect.Width > 1 && intersect_rect.Height > 1;
                        }

                        return false;
                    });

                    if (were_intersection)
                        return true;
                }

                return false;
            }
        }

        private List<Rect> GetSelectedPluginsIntersections
        {
            get
            {
                List<Rect> result = new();
                List<IPLuginHolder> selectedPlugins = pluginHolders.FindAll(p => p.Selected);
                for (int i = 0; i < selectedPlugins.Count; i++)
                {
                    // Each overlapping pair is visited twice, once from each side, so every
                    // intersection rectangle is added twice. Painting it twice with the same brush
                    // looks the same.
                    selectedPlugins.ForEach(p =>
                    {
                        if (selectedPlugins[i] != p)
                        {
                            Rect intersect_rect = p.Rect;
                            intersect_rect.Intersect(selectedPlugins[i].Rect);
                            if (intersect_rect.Width > 1 && intersect_rect.Height > 1)
                                result.Add(intersect_rect);
                        }
                    });
                }
                return result;
            }
        }

        /// <summary>
        /// Creates the plugin selector window.
        /// </summary>
        private PluginSelectorSystem(List<IPlugin> plugins, IPlugin initiator)
        {
            pluginHolders = new List<IPLuginHolder>();
            selectionPolylinePoints = new PointCollection();
            bindCommentFont = new Typeface("Verdana");
            emptySelection = true;

            // Store the plugins to select.
            this.listplugins = plugins;
            this.initiator = initiator; // Plugin which started the selection process.

            // Setup the plugin manager window.
            AllowsTransparency = true;
            WindowStyle = WindowStyle.None;
            Background = Brushes.Transparent;
            WindowStartupLocation = WindowStartupLocation.Manual;
            ShowInTaskbar = false;

            // Prepare the colors.
            byte r = Application.Instance.Themes.SelectedTheme.AccentColor.R;
            byte g = Application.Instance.Themes.SelectedTheme.AccentColor.G;
            byte b = Application.Instance.Themes.SelectedTheme.AccentColor.B;

            // Prepare content.
            content = new Grid();
            Content = content;

            // Get screen, selected for new window placing according to mouse position
            System.Drawing.Point current_mouse_pos = WPFMouse.GetMousePosition();
            // The overlay covers the screen under the mouse cursor. If no screen contains it, the
            // first screen is used.
            System.Drawing.Rectangle current_screen = WPFScreen.Instance.AllScreens[0].Bounds;
            for (int i = 0; i < WPFScreen.Instance.AllScreens.Length; i++)
            {
                System.Drawing.Rectangle rect = WPFScreen.Instance.AllScreens[i].Bounds;
                if (rect.Contains(current_mouse_pos))
                {
                    current_screen = WPFScreen.Instance.AllScreens[i].Bounds;
                    break;
                }
            }

            // Adjust location and size for the plugin manager window.
            Left = current_screen.X;
            Top = current_screen.Y;
            Width = current_screen.Width;
            Height = current_screen.Height;

            // Setup background.
            Rectangle background_rect = new() { Width = current_screen.Width, Height = current_screen.Height };
            background_rect.Fill = new SolidColorBrush(Color.FromArgb(80, r, g, b));
            background_rect.StrokeThickness = 2;
            Rectangle background = background_rect;
            content.Children.Add(background);
            // Inside a Grid these attached Canvas properties have no effect. The background simply
            // fills the grid from the window origin.
            Canvas.SetTop(background, current_screen.Left);
            Canvas.SetLeft(background, current_screen.Top);

            // Create union selection rectangle used to represent the selection result.
            unionRectWPF = new()
            {
                Width = 0, Height = 0,
                Fill = Brushes.Transparent,
                Stroke = new SolidColorBrush(Color.FromRgb(r, g, b)),
                StrokeThickness = 3,
                StrokeDashArray = new DoubleCollection(new[] { 4.0, 2.0 }),
                SnapsToDevicePixels = true,
                HorizontalAlignment = HorizontalAlignment.Left,
                VerticalAlignment = VerticalAlignment.Top
            };
            content.Children.Add(unionRectWPF);
            unionRectWPF.Visibility = Visibility.Hidden;

            // Create OK button which appears together with the union selection rectangle.
            okButton = new Button { Content = loc._("CREATE BIND"), Visibility = Visibility.Hidden };
            okButton.Click += OkButton_Click;
            content.Children.Add(okButton);
            // The disabled OK button still shows its tooltip, which explains why binding is not
            // available.
            ToolTipService.SetShowOnDisabled(okButton, true);
            Panel.SetZIndex(okButton, 10);

            // Create Cancel button which appears together with the union selection rectangle.
            cancelButton = new Button {
                Content = loc._("CANCEL"),
                Visibility = Visibility.Hidden};
            cancelButton.Click += CancelButton_Click;
            content.Children.Add(cancelButton);
            Panel.SetZIndex(cancelButton, 10);

            AplyButtonsStyles();

            // Create the polyline which appears when mouse button is pressed.
            selectionPolyline = new Polyline
            {
                Stroke = new SolidColorBrush(Color.FromRgb(r, g, b)),
                StrokeThickness = 5,
                Points = selectionPolylinePoints
            };

            content.Children.Add(selectionPolyline);
            // The trail sits below the buttons, which use z-index 10, so it never covers them.
            Panel.SetZIndex(selectionPolyline, 9);
            selectionPolyline.Visibility = Visibility.Hidden;
        }

        private void AplyButtonsStyles()
        {
            const string style_dir = "<ResourceDictionary xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' xmlns:local='clr-namespace:WpfApp1' >" +
                                     "<Style x:Key='bindButton' TargetType='{x:Type Button}'>" +
                                     "<Setter Property='HorizontalAlignment' Value='Left'/>" +
                                     "<Setter Property='VerticalAlignment' Value='Top'/>" +
                                     "<Setter Property='Width' Value='95'/>" +
                                     "<Setter Property='Height' Value='24'/>" +
                                     "<Setter Property='FontWeight' Value='Bold'/>" +
                                     "<Setter Property='FontSize' Value='10'/>" +
                                     "<Setter Property='FontFamily' Value='Arial Rounded MT Bold'/>" +
                                     "<Setter Property='Margin' Value='250,250,0,0'/>" +
                                     "</Style>" +
                                     "<Style x:Key='OkButton' TargetType='{x:Type Button}' BasedOn='{StaticResource bindButton}'>" +
                                     "<Setter Property='Background' Value='#6EDEFA'/>" +
                                     "<Setter Property='Foreground' Value='#131E28'/>" +
                                     "<Setter Property='Template'>" +
                                     "<Setter.Value>" +
                                     "<ControlTemplate TargetType='{x:Type Button}'>" +
                                     "<Border CornerRadius='1' Background='{TemplateBinding Background}' BorderThickness='0'>" +
                                     "<ContentPresenter HorizontalAlignment='Center' VerticalAlignment='Center'/>" +
                                     "</Border>" +
                                     "</ControlTemplate>" +
                                     "</Setter.Value>" +
                                     "</Setter>" +
                                     "<Style.Triggers>" +
                                     "<Trigger Property='IsMouseOver' Value='True'>" +
                                     "<Setter Property='Background' Value='#FFFFFF'/>" +
                                     "<Setter Property='Foreground' Value='#131E28'/>" +
                                     "</Trigger>" +
                                     "<Trigger Property='IsEnabled' Value='False'>" +
                                     "<Setter Property='Background' Value='#00566C'/>" +
                                     "<Setter Property='Foreground' Value='#0782A0'/>" +
                                     "</Trigger>" +
                                     "</Style.Triggers>" +
                                     "</Style>" +
                                     "<Style x:Key='CancelButton' TargetType='{x:Type Button}' BasedOn='{StaticResource bindButton}'>" +
                                     "<Setter Property='BorderBrush' Value='#6EDEFA'/>" +
                                     "<Setter Property='Foreground' Value='#6EDEFA'/>" +
                                     "<Setter Property='Template'>" +
                                     "<Setter.Value>" +
                                     "<ControlTemplate TargetType='{x:Type Button}'>" +
                                     "<Border CornerRadius='1' BorderBrush='{TemplateBinding BorderBrush}' BorderThickness='1' Background='Transparent'>" +
                                     "<ContentPresenter HorizontalAlignment='Center' VerticalAlignment='Center'/>" +
                                     "</Border>" +
                                     "</ControlTemplate>" +
                                     "</Setter.Value>" +
                                     "</Setter>" +
                                     "<Style.Triggers>" +
                                     "<Trigger Property='IsMouseOver' Value='True'>" +
                                     "<Setter Property='Foreground' Value='#FFFFFF'/>" +
                                     "<Setter Property='BorderBrush' Value='#FFFFFF'/>" +
                                     "</Trigger>" +
                                     "</Style.Triggers>" +
                                     "</Style>" +
                                     "</ResourceDictionary>";
        
            // Button styles are parsed from inline XAML at runtime. The theme colours set
            // afterwards override the style's fixed Background and Foreground, but the disabled
            // trigger sets its own colours.
            if (XamlReader.Parse(style_dir) is ResourceDictionary rd)
            {
                okButton.Style = rd["OkButton"] as Style;
                cancelButton.Style = rd["CancelButton"] as Style;

                okButton.Background = new SolidColorBrush(Application.Instance.Themes.SelectedTheme.AccentColor.ToWpfColor());
                okButton.Foreground = new SolidColorBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor.ToWpfColor());
                cancelButton.Background = new SolidColorBrush(Application.Instance.Themes.SelectedTheme.AccentColor.ToWpfColor());
                cancelButton.Foreground = new SolidColorBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor.ToWpfColor());
                cancelButton.BorderBrush = new SolidColorBrush(Application.Instance.Themes.SelectedTheme.AccentColor.ToWpfColor());
            }
        }

        /// <summary>
        /// Starts the plugin selector.
        /// </summary>
        public static List<IPlugin> Select(List<IPlugin> plugins, IPlugin initiator)
        {
            // Return null if another selection is going on.
            if (alreadyHavePluginSelector)
                return null;

            List<IPlugin> result = null;
            try
            {
                alreadyHavePluginSelector = true;
                
                var ps = new PluginSelectorSystem(plugins, initiator);
                // Cancel, Escape and closing the window all return null. Only a confirmed dialog
                // returns the selected plugins, ordered bottom to top in the window stack.
                if (ps.ShowDialog() == true)
                    result = GetSortedPluginsByZIndex(ps.SelectedPlugins);
            }
            finally
            {
                // The flag is reset even if construction or ordering throws, so later selections
                // are not blocked for good.
                alreadyHavePluginSelector = false;
            }

            return result;
        }

        /// <summary>
        /// This function is called to paint the whole selection area.
        /// </summary>
        protected override void OnRender(DrawingContext drawingContext)
        {
            // Call the superclass to duly paint the window.
            base.OnRender(drawingContext);

            // Prepare the colors.
            byte r = Application.Instance.Themes.SelectedTheme.AccentColor.R;
            byte g = Application.Instance.Themes.SelectedTheme.AccentColor.G;
            byte b = Application.Instance.Themes.SelectedTheme.AccentColor.B;

            // Go through the list of plugins and highlight the plugins which are marked as selected.
            for (int i = 0; i < pluginHolders.Count; i++)
            {
                if (pluginHolders[i].Selected)
                {
                    Rect rc = pluginHolders[i].Rect;

                    // Fill the plugin's rectangle with the highlighting color.
                    SolidColorBrush brush = new(Color.FromArgb(80, r, g, b));
                    drawingContext.DrawRectangle(brush, null, rc);
                }
            }

            // Paint the polyline describing mouse selection.
            if (selectionPolylinePoints.Count > 1)
            {
                // Fades the trail in from the oldest segment. With 5 points the step is 63.75, so
                // the segment alphas are 63, 127, 191 and 255, and the newest segment is opaque.
                double color_step = 255.0 / (selectionPolylinePoints.Count - 1);
                for (int i = 0; i < selectionPolylinePoints.Count - 1; i++)
                {
                    Pen pen = new(new SolidColorBrush(Color.FromArgb((byte)((i + 1) * color_step), r, g, b)), 5);
                    drawingContext.DrawLine(pen, selectionPolylinePoints[i], selectionPolylinePoints[i + 1]);
                }
                // The two circles mark the current cursor end of the trail: a translucent halo of
                // radius 8 around a solid dot of radius 5.
                drawingContext.DrawEllipse(new SolidColorBrush(Color.FromArgb(125, r, g, b)), null, selectionPolylinePoints[selectionPolylinePoints.Count - 1], 8, 8);
                drawingContext.DrawEllipse(new SolidColorBrush(Color.FromRgb(r, g, b)), null, selectionPolylinePoints[selectionPolylinePoints.Count - 1], 5, 5);
            }

            // Draw bind comment and selection intersections
            BindState bind_status = BindStatus;
            if (bind_status != BindState.Ok)
            {
                // The warning is drawn near the bottom-right of the selection union, just above
                // the buttons. With an empty union it falls near the window's top-left.
                string bind_comment = bind_status == BindState.NotEnoughPlugins ?
                    loc._("Bind requires at least two panels") : loc._("Panels intersections are not allowed");
                SolidColorBrush brush = new(Application.Instance.Themes.SelectedTheme.DangerColor.ToWpfColor());
                drawingContext.DrawText(
                    new FormattedText(
                bind_comment, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, bindCommentFont, 14, brush, VisualTreeHelper.GetDpi(this).PixelsPerDip),
                    new Point(unionRect.Right - 20, unionRect.Bottom - 80));

                // Draw selection intersections if there are any
                if (bind_status == BindState.HasIntersection)
                    foreach (Rect rect in GetSelectedPluginsIntersections)
                        drawingContext.DrawRectangle(brush, null, rect);
            }
        }

        /// <summary>
        /// Switches the window to software rendering if required.
        /// </summary>
        protected override void OnSourceInitialized(EventArgs e)
        {
            // Call the superclass to duly initialize the window.
            base.OnSourceInitialized(e);

            // Use software rendering if required.
            if (WPFChromiumCreator.useSoftwareRenderMode)
            {
                // Software rendering can be applied only after the window has an HWND, which is
                // why this happens here rather than in the constructor.
                HwndSource hwnd_source = PresentationSource.FromVisual(this) as HwndSource;
                if (hwnd_source != null)
                {
                    hwnd_source.CompositionTarget.RenderMode = RenderMode.SoftwareOnly;
                }
            }
        }

        /// <summary>
        /// This function performs functions needed on mouse left gone down.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            // A press over the OK button must not start a selection gesture. Otherwise the release
            // would toggle the panel under the button and recalculate the selection before the
            // click is handled.
            if (IsClickOnOkButton(e))
                return;

            // Call the superclass to allow default processing.
            base.OnMouseLeftButtonDown(e);

            // Setup default processing of mouse's down event - rememer down position.
            mouseDownPoint = e.GetPosition(this);
        }

        /// <summary>
        /// This function performs functions needed on mouse move.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            // Call the superclass to allow default processing.
            base.OnMouseMove(e);

            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // Add the current mouse position to the polyline.
                Point pt = e.GetPosition(this);
                selectionPolylinePoints.Add(pt);

                // Keeps at most 49 points, so the drawn trail stays a short tail behind the cursor
                // instead of the whole drag path.
                while (selectionPolylinePoints.Count >= 50)
                {
                    // Remove the first point from the polyline.
                    selectionPolylinePoints.RemoveAt(0);
                }

                IPLuginHolder plugin = GetPluginByPosition(pt);
                // Dragging only ever adds panels to the selection. Deselecting is possible only by
                // a click without movement on mouse up.
                if (plugin != null && !plugin.Selected)
                {
                    // Select the plugin if it was not alredy selected.
                    plugin.Selected = true;
                }

                // Repaint the window.
                InvalidateVisual();
            }
        }

        /// <summary>
        /// This function performs functions needed on mouse left gone up.
        /// </summary>
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            // Same reason as on mouse down: a release over the OK button is left to the button's
            // own Click handling.
            if (IsClickOnOkButton(e))
                return;

            // Call the superclass to allow default processing.
            base.OnMouseLeftButtonUp(e);

            Point pt = e.GetPosition(this);

            // Make sure that mouse left button was pressed at some place in this window before we return true.
            if (mouseDownPoint == null)
                return;

            // Check whether we just clicked mouse button without moving (we allow 3 pixel divergency). In such
            // case we need to select or unselect plugin right below the cursor.
            if (Math.Abs(pt.X - mouseDownPoint.Value.X) <= 3)
            {
                if (Math.Abs(pt.Y - mouseDownPoint.Value.Y) <= 3)
                {
                    // Get the plugin beneath the cursor.
                    IPLuginHolder plugin = GetPluginByPosition(pt);

                    // Is the plugin selected?
                    if (plugin != null)
                    {
                        // Select/Deselect the plugin if the mouse pointer is above it.
                        plugin.Selected = !plugin.Selected;
                    }
                }
            }

            // Recalculate selection rectangle.
            RecalcSelectionRectangle();

            // Prepare for exit.
            mouseDownPoint = null;
            selectionPolylinePoints.Clear();

            // Repaint the window.
            InvalidateVisual();
        }

        /// <summary>
        /// Checks whether the mouse event click on the okButton.
        /// </summary>
        private bool IsClickOnOkButton(MouseButtonEventArgs e)
        {
            Point pt = e.GetPosition(okButton);
            // Hit-tests against the button's declared Width and Height from its style. This
            // applies even while the button is hidden, so the area stays blocked when it is not
            // shown.
            return (pt.X >= 0 && pt.X < okButton.Width && pt.Y >= 0 && pt.Y < okButton.Height);
        }

        /// <summary>
        /// Gets the plugin beneath the specified point.
        /// </summary>
        private IPLuginHolder GetPluginByPosition(Point pt)
        {
            for (int i = 0; i < pluginHolders.Count; i++)
            {
                if (pluginHolders[i].Rect.Contains((int)pt.X, (int)pt.Y))
                {
                    return pluginHolders[i];
                }
            }
            return null;
        }

        /// <summary>
        /// This function performs functions needed on content rendered.
        /// </summary>
        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);

            // Prepare plugins for selection
            List<IPlugin> plugins = GetSortedPluginsByZIndex(
                    listplugins.Where(p => !p.ChildMode));

            for (int i = 0; i < plugins.Count; i++)
            {
                System.Drawing.Rectangle rc = plugins[i].Window.Bounds;
                // Plugin bounds are in screen coordinates. Only the corner is converted, while
                // width and height are copied unscaled, so the rectangles line up only when device
                // pixels and WPF units match.
                Point position = this.PointFromScreen(new Point(rc.X, rc.Y));
                // Plugins arrive bottom to top, and each is inserted at the front, so
                // pluginHolders ends up topmost first. GetPluginByPosition returns the first
                // match, which makes a click on overlapping panels hit the one visually on top.
                pluginHolders.Insert(0, new IPLuginHolder
                {
                    Plugin = plugins[i],
                    Rect = new Rect(position.X, position.Y, rc.Width, rc.Height),
                    Selected = plugins[i] == initiator
                });
            }

            // Set default selection size
            RecalcSelectionRectangle();

            // Forces the window to be repainted
            InvalidateVisual();
        }

        /// <summary>
        /// Recalculates the Rectangle which is encircling all selected plugins.
        /// </summary>
        private void RecalcSelectionRectangle()
        {
            amountOfSelectedPlugins = 0;
            unionRect = System.Drawing.Rectangle.Empty;

            for (int i = 0; i < pluginHolders.Count; i++)
            {
                if (pluginHolders[i].Selected)
                {
                    // Get the rectangle encircling this plugin.
                    var plugin_rect = new System.Drawing.Rectangle((int)pluginHolders[i].Rect.Left, (int)pluginHolders[i].Rect.Top,
                                                    (int)pluginHolders[i].Rect.Width, (int)pluginHolders[i].Rect.Height);

                    // Calculate the union of all plugins' rectangles.
                    unionRect = (unionRect.IsEmpty) ? plugin_rect : System.Drawing.Rectangle.Union(unionRect, plugin_rect);

                    amountOfSelectedPlugins++;
                }
            }

            // Is the union rectangle visible?
            if (!unionRect.IsEmpty)
            {
                // Update the size and position of the union rectangle
                cancelButton.Margin = new Thickness(unionRect.Right - okButton.Width - 22, unionRect.Bottom - okButton.Height - 21, 0, 0);
                okButton.Margin = new Thickness(unionRect.Right - okButton.Width * 2 - 22 - 10, unionRect.Bottom - okButton.Height - 21, 0, 0);
                cancelButton.Visibility = okButton.Visibility = Visibility.Visible;
                unionRectWPF.Visibility = Visibility.Visible;
                // The animation starts from the rectangle's current on-screen geometry, so a new
                // union smoothly follows on from the previous one.
                Rect unionRectWPFPrev = new (unionRectWPF.Margin.Left, unionRectWPF.Margin.Top, unionRectWPF.ActualWidth, unionRectWPF.ActualHeight);

                // On mouse drag empty slection starts to happen rapidly in pretty small rectangle,
                // so we need some more place to start animation from smaller rectanle to a union
                if (emptySelection)
                {
                    unionRectWPFPrev = new (unionRect.Left, unionRect.Top, unionRect.Width, unionRect.Height);
                    unionRectWPFPrev.Inflate(75, 75);
                }
                emptySelection = false;

                DoubleAnimation sizeAnimationWidth = new
                (
                    unionRectWPFPrev.Width,
                    unionRect.Width,
                    new Duration(TimeSpan.FromMilliseconds(200))
                );

                DoubleAnimation sizeAnimationHeight = new
                (
                    unionRectWPFPrev.Height,
                    unionRect.Height,
                    new Duration(TimeSpan.FromMilliseconds(200))
                );

                ThicknessAnimation marginAnimation = new()
                {
                    From = new Thickness(unionRectWPFPrev.X, unionRectWPFPrev.Y, 0, 0),
                    To = new Thickness(unionRect.Left, unionRect.Top, 0, 0),
                    Duration = TimeSpan.FromMilliseconds(200)
                };

                unionRectWPF.BeginAnimation(WidthProperty, sizeAnimationWidth);
                unionRectWPF.BeginAnimation(HeightProperty, sizeAnimationHeight);
                unionRectWPF.BeginAnimation(MarginProperty, marginAnimation);
            }
            else
            {
                cancelButton.Visibility = okButton.Visibility = Visibility.Hidden;
                unionRectWPF.Visibility = Visibility.Hidden;
                emptySelection = true;
            }

            // OK is enabled only for two or more selected panels that do not intersect. Enter in
            // OnKeyDown checks the same condition.
            bool bind_availible = BindStatus == BindState.Ok;
            okButton.IsEnabled = bind_availible;
            if (bind_availible)
            {
                okButton.Background = new SolidColorBrush(Application.Instance.Themes.SelectedTheme.AccentColor.ToWpfColor());
                okButton.Foreground = new SolidColorBrush(Application.Instance.Themes.SelectedTheme.ActiveTextColor.ToWpfColor());
            }
            else
            {
                // The faded colours keep the accent hue at an alpha of 50 to show that binding is
                // unavailable.
                okButton.Background = new SolidColorBrush(System.Drawing.Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.AccentColor).ToWpfColor());
                okButton.Foreground = new SolidColorBrush(System.Drawing.Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.ActiveTextColor).ToWpfColor());
            }

            okButton.ToolTip =
                BindStatus switch
                {
                    BindState.Ok => loc._("Create new bind with selected panels"),
                    BindState.NotEnoughPlugins => loc._("Please select at least two panels to create a new bind."),
                    BindState.HasIntersection => loc._("It is not allowed to bind intersected panels."),
                    _ => string.Empty
                };

            InvalidateVisual();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            if (e.Key == Key.Escape)
            {
                CancelButton_Click(this, null);
            }
            else if (e.Key == Key.Enter && BindStatus == BindState.Ok)
            {
                OkButton_Click(this, null);
            }
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        /// <summary>
        /// Gets called when the OK button was pressed.
        /// </summary>
        private void OkButton_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        /// <summary>
        /// Gets created for comparing plugin handles by the means of order in the collection.
        /// </summary>
        private sealed class IPLuginHolder
        {
            public IPlugin Plugin { get; set; }

            public bool Selected { get; set; }

            public Rect Rect { get; set; }
        }

        private static List<IPlugin> GetSortedPluginsByZIndex(IEnumerable<IPlugin> list)
        {
            Dictionary<IntPtr, IPlugin> hwnd_to_plugin_map = new();

            foreach (IPlugin plugin in list)
            {
                IntPtr hndl = new WindowInteropHelper(plugin.Window as Window).Handle;
                if (hndl != IntPtr.Zero)
                    hwnd_to_plugin_map[hndl] = plugin;
            }

            // Every plugin must have a created window handle, and no two may share one. If any
            // handle is zero or duplicated, the counts differ and the call throws instead of
            // silently dropping plugins.
            if (hwnd_to_plugin_map.Count != list.Count())
                throw new ArgumentOutOfRangeException();

            List<IPlugin> plugins_sorted_by_z = new();

            // With nothing to order there is no handle to start the walk from, so an empty input
            // returns an empty list.
            if (hwnd_to_plugin_map.Count == 0)
                return plugins_sorted_by_z;

            // Walks the whole Win32 z-order from the bottommost window upward via GW_HWNDPREV, so
            // the result lists plugins bottom to top and the topmost one comes last. Any known
            // handle works as a starting point because GW_HWNDLAST resolves to the same last
            // sibling. Windows not in the map are skipped.
            for (IntPtr i = GetWindow(hwnd_to_plugin_map.Keys.ElementAt(0), GetWindow_Cmd.GW_HWNDLAST); i != IntPtr.Zero; i = GetWindow(i, GetWindow_Cmd.GW_HWNDPREV))
                if (hwnd_to_plugin_map.ContainsKey(i))
                    plugins_sorted_by_z.Add(hwnd_to_plugin_map[i]);

            return plugins_sorted_by_z;
        }
    }
}
