/*
 * Groups several existing plugin windows into one container window, with each child laid out by
 * percentage margins so it scales as the container is resized. Populate receives the plugins,
 * FitBindPanelWindow sizes the container around them, and AttachChilds reparents each child and
 * converts its screen bounds into margins relative to the container's client area. The Settings
 * getter saves those margins under each child's ID, and the setter reads them into
 * loadedPanelsLocation, which AttachChilds uses once and then clears. Unbind reverses the
 * parenting, and a child's margins are saved and restored around full-screen mode. Keyboard and
 * drag-drop input is forwarded to the focused child or to the child under the mouse.
 */
using System;
using System.Linq;
using System.Drawing;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace BindPanel
{
    /// <summary>
    /// Keeps two rectangles in step: the whole window and the client area the children fill, which
    /// is 20 pixels shorter at the top and 3 pixels smaller on each side.
    /// </summary>
    public class BindPanel : ContainerPlugin, IContainerPlugin
    {
        /// <summary>
        /// Registers the panel as a tool window that resizes its children, accepts drops, opens
        /// centered at an absolute default size and shows no full-screen button.
        /// </summary>
        public static PluginInfo GetInfo() => new PluginInfo
        {
            Name = "BindPanel",
            Title = loc.key("Bind"),
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
            {
                PluginType = PluginType.ToolWindow,
                WindowBehavior = NativeWindowBehavior.HideOnMoving,
                StickingEnabled = StickyWindowBehavior.StickyVisibility,
                BindingBehaviour = BindingBehaviour.DoesntClingToScreenEdges,
                ContainerPluginWithResizeChilds = true,
                AllowDrop = true,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                WindowDefaultSizeType = NativeWindowDefaultSizeType.Absolute,
                BrowserUsageType = BrowserUsageType.Partial,
                AllowFullScreenButton = false
            }
        };

        /// <summary>
        /// Class name added to a child's "panel" HTML element only while the child is bound and not
        /// in full-screen mode.
        /// </summary>
        private const string IN_BIND_CLASS = "inBind";
        /// <summary>
        /// Set each time the HeaderContextMenuItems getter runs, and stays null until then, so
        /// ShowContextMenu checks it before use.
        /// </summary>
        private NativeMenuItem unbindMenuItem;
        /// <summary>
        /// Margins saved when a child enters full-screen mode, keyed by the child plugin; a later
        /// entry for the same child overwrites the earlier one.
        /// </summary>
        private readonly Dictionary<IPlugin, BindChildPanelMarginInfo> storedMarginValues = new Dictionary<IPlugin, BindChildPanelMarginInfo>();
        /// <summary>
        /// Example: a window at (100,100) sized 400x300 has the client rectangle (103,123) sized
        /// 394x274, after 20 pixels come off the top and 3 pixels come off each side.
        /// </summary>
        private Rectangle bindPanelClientRectangle, bindPanelRectangle;
        /// <summary>
        /// Non-null once saved settings have been applied, which makes FitBindPanelWindow keep the
        /// current window bounds; AttachChilds prefers these margins over computed ones and then
        /// sets the list back to null.
        /// </summary>
        private List<BindPanelChildItemLayoutInfo> loadedPanelsLocation;
        /// <summary>
        /// Last plugin returned by ActivePlugin, used as a fallback when no child currently has
        /// native focus.
        /// </summary>
        private IPlugin prevActivePlugin;

        public override Size DefaultSize => new Size(100, 20);

        /// <summary>
        /// Tries three sources in turn: the focused child, where a container child is replaced by
        /// its own ActivePlugin; then a focused active plugin inside any container child; then the
        /// previous result, as long as it still belongs to this panel.
        /// </summary>
        public IPlugin ActivePlugin
        {
            get
            {
                var plugin = childPlugins.Find(p => p.Window.FocusedNative);

                // A focused container child is replaced by its inner active plugin, which may be
                // null and so lets the later fallbacks run.
                if (plugin is IContainerPlugin container)
                {
                    plugin = container.ActivePlugin;
                }

                if (plugin == null)
                {
                    foreach (var childPlugin in childPlugins)
                    {
                        if (childPlugin is IContainerPlugin cPlugin && cPlugin.ActivePlugin is { } activePlugin &&
                            activePlugin.Window.FocusedNative)
                        {
                            // Records the nested plugin as the fallback before returning it, which
                            // skips the parent check below.
                            return prevActivePlugin = activePlugin;
                        }
                    }
                }

                if (plugin == null && prevActivePlugin is { } prevPlugin)
                {
                    // The grandparent is compared when one exists and the parent otherwise, so a
                    // plugin nested one level inside a container child still counts as belonging
                    // to this panel.
                    var pluginParent = prevPlugin.ParentPlugin;

                    if (pluginParent?.ParentPlugin is { } parentOfParent)
                    {
                        pluginParent = parentOfParent;
                    }

                    if (pluginParent == this)
                    {
                        plugin = prevPlugin;
                    }
                }

                // Only a non-null result replaces the fallback, so losing focus does not erase it.
                if (plugin != null)
                {
                    prevActivePlugin = plugin;
                }

                return plugin;
            }
        }

        protected override string CloseConfirmSettingName => "ConfirmBindClose";

        public override void Initialize()
        {
            base.Initialize();

            Window.MinHeight = UnitSize.Height;
            Window.MinWidth = UnitSize.Width;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // A "PARAMETER" list of plugins means a new bind from existing windows, so the window
            // is fitted around them before they are attached.
            if (args?.GetParam("PARAMETER") is List<IPlugin> allPlugins)
            {
                FitBindPanelWindow(allPlugins);
                AttachChilds();
            }

            // Pending child IDs mean a restore from saved state; this runs as well when the first
            // branch has already attached children.
            if (childIDtoRestore != null)
            {
                AttachChilds();
            }
        }

        protected override void AttachChilds()
        {
            base.AttachChilds();

            // Returns early when there are no children.
            if (childPlugins?.Count == 0)
            {
                return;
            }

            // Built from the outer and client rectangles and passed as the fixed margin to every
            // child's layout.
            var gridPanelThickness = new NativeThickness(bindPanelRectangle, bindPanelClientRectangle);
            for (var i = 0; i < childPlugins.Count; i++)
            {
                var childPlugin = childPlugins[i];
                var bounds = ((IBound)childPlugin.Window).Bounds;

                // Each edge becomes a percentage of the client size. Example: client (103,123)
                // sized 394x274 and child left 200: (200-103)/394*100 gives about 24.6; a child
                // edge that matches the client edge gives 0.
                var childPluginLocation = new NativeThickness(
                    (bounds.Left - bindPanelClientRectangle.Left) / (double)bindPanelClientRectangle.Width * 100d,
                    (bounds.Top - bindPanelClientRectangle.Top) / (double)bindPanelClientRectangle.Height * 100d,
                    (bindPanelClientRectangle.Right - bounds.Right) / (double)bindPanelClientRectangle.Width * 100d,
                    (bindPanelClientRectangle.Bottom - bounds.Bottom) / (double)bindPanelClientRectangle.Height * 100d);

                // Saved margins take precedence over the ones computed from the child's current
                // bounds.
                if (loadedPanelsLocation?.FirstOrDefault(p => p.ChildPluginID == childPlugin.ID) is { } childLocation)
                {
                    childPluginLocation = childLocation.MarginRelative;
                }

                // Reparenting comes before the layout call so the relative margins apply inside
                // this window.
                Application.Instance.SendCommand(new ApplicationCommandSetParent
                {
                    Plugin = childPlugin,
                    Parent = this
                });
                childPlugin.Window.Layout.SetRelativeMarginType(childPluginLocation, Window, gridPanelThickness);

                // Hides the child's control box, adds the bound CSS class and subscribes to
                // full-screen changes.
                SetPluginInBindState(childPlugin, true, ChildPanel_FullScreenModeChanged);
                childPlugin.Window.Browser?.Redraw();
            }

            // Cleared so later calls compute margins from live bounds again.
            loadedPanelsLocation = null;

            // Only a newly created bind is clamped to the screen, and Bounds is assigned only when
            // the clamp changed something.
            if (CreationType == PluginCreationType.New)
            {
                var windowBounds = Window.Bounds;
                var newWindowBounds = CheckScreenBorders(Window.Screen, windowBounds);

                if (newWindowBounds != windowBounds)
                {
                    Window.Bounds = newWindowBounds;
                }
            }
        }

        /// <summary>
        /// Sets childPlugins and both rectangles, working inward from the window bounds in a
        /// restore and outward from the children's bounds otherwise.
        /// </summary>
        protected override void FitBindPanelWindow(List<IPlugin> allPlugins)
        {
            // Restore path: the window already has its saved bounds, so the client rectangle is
            // derived from them.
            if (loadedPanelsLocation != null)
            {
                childPlugins = new List<IPlugin>(allPlugins);

                var newWindowBounds = Window.Bounds;
                bindPanelRectangle = newWindowBounds;
                newWindowBounds.Y += 20;
                newWindowBounds.Height -= 20;
                newWindowBounds.Inflate(-3, -3);
                bindPanelClientRectangle = newWindowBounds;

                return;
            }

            // Needs at least one plugin because it starts from index 0; the loop unions every
            // child's bounds into one rectangle.
            var windowBounds = allPlugins[0].Window.Bounds;
            for (var i = 0; i < allPlugins.Count; i++)
            {
                windowBounds = Rectangle.Union(windowBounds, allPlugins[i].Window.Bounds);
            }

            bindPanelClientRectangle = windowBounds;

            childPlugins = new List<IPlugin>(allPlugins);

            // The reverse of the restore branch: the client area (103,123) sized 394x274 grows to
            // the window (100,100) sized 400x300.
            windowBounds.Y -= 20;
            windowBounds.Height += 20;
            windowBounds.Inflate(3, 3);
            bindPanelRectangle = windowBounds;
            Window.Position = windowBounds.Location;
            Window.Size = windowBounds.Size;
        }

        /// <summary>
        /// Looks for the screen that contains the rectangle's center; if no screen contains it, the
        /// rectangle comes back unchanged.
        /// </summary>
        private static Rectangle CheckScreenBorders(INativeScreens screens, Rectangle r)
        {
            try
            {
                var middle = new Point(r.X + r.Width / 2, r.Y + r.Height / 2);
                if (screens.AllScreens.FirstOrDefault(p => p.Bounds.Contains(middle)) is { } currentScreen)
                {
                    var workingArea = currentScreen.WorkingArea;

                    // When the "ActiveWindowBound" setting equals this screen's working area, the
                    // top 52 pixels are left out of the usable area.
                    if (Application.Instance.Settings.GetSettingValue("ActiveWindowBound") is Rectangle bound &&
                        workingArea == bound)
                    {
                        workingArea.Y += 52;
                        workingArea.Height -= 52;
                    }

                    // The top and left edges are moved first, keeping the size, and the bottom and
                    // right are then cut by shrinking. Example: area 0..1040 tall and a rectangle
                    // at Y=900 with height 300 keeps Y and shrinks to height 140.
                    if (r.Y < workingArea.Y)
                    {
                        r.Y = workingArea.Y;
                    }

                    if (r.X < workingArea.X)
                    {
                        r.X = workingArea.X;
                    }

                    if (r.Bottom > workingArea.Bottom)
                    {
                        r.Height -= r.Bottom - workingArea.Bottom;
                    }

                    if (r.Right > workingArea.Right)
                    {
                        r.Width -= r.Right - workingArea.Right;
                    }
                }
            }
            catch (Exception e)
            {
                // A failure is logged and the rectangle is returned as adjusted so far.
                Core.Instance.Loggers.Log(e);
            }

            return r;
        }

        /// <summary>
        /// Runs on the window's thread through InvokeAsync: each child is detached and restored to
        /// its normal style, and then the container closes.
        /// </summary>
        protected override void Unbind(bool correctPosition = true)
        {
            Window.InvokeAsync(() =>
            {
                for (var i = 0; i < childPlugins.Count; i++)
                {
                    var childPlugin = childPlugins[i];
                    Application.Instance.SendCommand(new ApplicationCommandSetParent
                    {
                        Plugin = childPlugin,
                        Parent = null
                    });

                    SetPluginInBindState(childPlugin, false, ChildPanel_FullScreenModeChanged);
                }
                Window.Close();
                return true;
            });
        }

        /// <summary>
        /// Acts only on Plugin instances. A GroupPanel's header is hidden while bound, and the
        /// full-screen handler is added on bind and removed on unbind.
        /// </summary>
        private static void SetPluginInBindState(IPlugin pluginParam, bool inBind, Action<IPlugin> processFullScreenStateChanged)
        {
            if (pluginParam is Plugin plugin)
            {
                UpdateChildPanelStyle(plugin, inBind);

                if (plugin.Name == "GroupPanel")
                {
                    plugin.HeaderVisible = !inBind;
                    ((GroupPanel)plugin).InBind = inBind;
                    plugin.UpdateLayout();
                }

                if (inBind)
                {
                    plugin.OnFullScreenModeChanged += processFullScreenStateChanged;
                }
                else
                {
                    plugin.OnFullScreenModeChanged -= processFullScreenStateChanged;
                }
            }
        }

        /// <summary>
        /// On entering full-screen mode the child's margins are saved and it fills the window with
        /// zero margins. On leaving, the saved margins are restored if any exist, and the style is
        /// then refreshed.
        /// </summary>
        private void ChildPanel_FullScreenModeChanged(IPlugin obj)
        {
            try
            {
                if (obj.FullScreenMode)
                {
                    storedMarginValues[obj] = new BindChildPanelMarginInfo
                    {
                        Margin = obj.Window.Layout.MarginRelative,
                        FixedMargin = obj.Window.Layout.MarginNonClient
                    };
                    obj.Window.Layout.SetRelativeMarginType(new NativeThickness(0d), Window, new NativeThickness(0d));
                }
                else if (storedMarginValues.TryGetValue(obj, out var marginInfo))
                {
                    obj.Window.Layout.SetRelativeMarginType(marginInfo.Margin, Window, marginInfo.FixedMargin);
                }

                UpdateChildPanelStyle(obj, true);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// The control box is hidden while bound. The CSS class is added only when the child is
        /// bound and not in full-screen mode, and removed otherwise.
        /// </summary>
        private static void UpdateChildPanelStyle(IPlugin pluginParam, bool inBind)
        {
            if (pluginParam is Plugin plugin)
            {
                plugin.ControlBoxVisible = !inBind;
                plugin.Window.Browser?.UpdateHtml("panel", inBind && !plugin.FullScreenMode
                        ? HtmlAction.AddClass
                        : HtmlAction.RemoveClass, IN_BIND_CLASS);
            }
        }

        /// <summary>
        /// Adds a "childPluginsLocation" group with one group per child ID, each holding four
        /// debug-only percentage margins.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                try
                {
                    var locationSettings = new List<SettingItem>();
                    // With no restore pending, margins come from the live child layouts; otherwise
                    // the children are not attached yet, so the loaded values are written back.
                    if (childIDtoRestore == null)
                    {
                        for (var i = 0; i < childPlugins.Count; i++)
                        {
                            // Each child has its own try block, so one failure drops only that
                            // child's entry.
                            try
                            {
                                var childPluginLocationSettings = new List<SettingItem>
                                {
                                    new SettingItemDouble("Left", childPlugins[i].Window.Layout.MarginRelative.Left, 0) { VisibilityMode = VisibilityMode.Debug },
                                    new SettingItemDouble("Top", childPlugins[i].Window.Layout.MarginRelative.Top, 0) { VisibilityMode = VisibilityMode.Debug },
                                    new SettingItemDouble("Right", childPlugins[i].Window.Layout.MarginRelative.Right, 0) { VisibilityMode = VisibilityMode.Debug },
                                    new SettingItemDouble("Bottom", childPlugins[i].Window.Layout.MarginRelative.Bottom, 0) { VisibilityMode = VisibilityMode.Debug }
                                };

                                locationSettings.Add(new SettingItemGroup(childPlugins[i].ID, childPluginLocationSettings, sortIndex: 0)
                                {
                                    VisibilityMode = VisibilityMode.Debug
                                });
                            }
                            catch (Exception e)
                            {
                                Core.Instance.Loggers.Log(e);
                            }
                        }
                    }
                    else
                    {
                        for (var i = 0; i < loadedPanelsLocation.Count; i++)
                        {
                            var childPluginLocation = loadedPanelsLocation[i];
                            try
                            {
                                var childPluginLocationSettings = new List<SettingItem>
                                {
                                    new SettingItemDouble("Left", childPluginLocation.MarginRelative.Left, 0) { VisibilityMode = VisibilityMode.Debug },
                                    new SettingItemDouble("Top", childPluginLocation.MarginRelative.Top, 0) { VisibilityMode = VisibilityMode.Debug },
                                    new SettingItemDouble("Right", childPluginLocation.MarginRelative.Right, 0) { VisibilityMode = VisibilityMode.Debug },
                                    new SettingItemDouble("Bottom", childPluginLocation.MarginRelative.Bottom, 0) { VisibilityMode = VisibilityMode.Debug }
                                };

                                locationSettings.Add(new SettingItemGroup(childPluginLocation.ChildPluginID, childPluginLocationSettings, sortIndex: 0)
                                {
                                    VisibilityMode = VisibilityMode.Debug
                                });
                            }
                            catch (Exception e)
                            {
                                Core.Instance.Loggers.Log(e);
                            }
                        }
                    }

                    settings.Add(new SettingItemGroup("childPluginsLocation", locationSettings, sortIndex: 0));
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                return settings;
            }
            // The base setter runs first and childIDtoRestore is read after it. The list is
            // created even when nothing is restored, which still sends FitBindPanelWindow down its
            // restore path.
            set
            {
                base.Settings = value;

                loadedPanelsLocation = new List<BindPanelChildItemLayoutInfo>();
                if (childIDtoRestore != null)
                {
                    for (var i = 0; i < childIDtoRestore.Count; i++)
                    {
                        try
                        {
                            // A child with no saved group is skipped. A cast failure is logged and
                            // skips only that child.
                            if (value.GetItemByPath("childPluginsLocation", childIDtoRestore[i]) is SettingItemGroup locationGroup)
                            {
                                var relativeMargin = new NativeThickness
                                {
                                    Left = (double)((List<SettingItem>)locationGroup.Value).GetItemByName("Left").Value,
                                    Top = (double)((List<SettingItem>)locationGroup.Value).GetItemByName("Top").Value,
                                    Right = (double)((List<SettingItem>)locationGroup.Value).GetItemByName("Right").Value,
                                    Bottom = (double)((List<SettingItem>)locationGroup.Value).GetItemByName("Bottom").Value,
                                };
                                loadedPanelsLocation.Add(new BindPanelChildItemLayoutInfo { ChildPluginID = childIDtoRestore[i], MarginRelative = relativeMargin });
                            }
                        }
                        catch (Exception e)
                        {
                            Core.Instance.Loggers.Log(e);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Remaps pending child IDs so that the ID match in AttachChilds still finds them after the
        /// plugin IDs change; IDs with no mapping stay as they are.
        /// </summary>
        public override void ReplaceGUID(Dictionary<string, string> guidMaps)
        {
            base.ReplaceGUID(guidMaps);

            if (loadedPanelsLocation != null)
            {
                for (int i = 0; i < loadedPanelsLocation.Count; i++)
                {
                    if (guidMaps.TryGetValue(loadedPanelsLocation[i].ChildPluginID, out string newGuid))
                    {
                        loadedPanelsLocation[i].ChildPluginID = newGuid;
                    }
                }
            }
        }

        public override void Dispose()
        {
            base.Dispose();
        }

        /// <summary>
        /// The unbind item is hidden while the panel is locked, once the menu items have been
        /// built.
        /// </summary>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            if (unbindMenuItem != null)
            {
                unbindMenuItem.Visible = !Locked;
            }
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Builds new items on every read and stores the unbind and always-on-top items in fields;
        /// all four share one click handler and differ by Tag.
        /// </summary>
        protected override List<NativeMenuItem> HeaderContextMenuItems
        {
            get
            {
                return new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        Action = OnHeaderContextMenuClick,
                        Tag = "rename",
                        Text = loc._("Rename")
                    },
                    (unbindMenuItem = new NativeMenuItem
                    {
                        Action = OnHeaderContextMenuClick,
                        Tag = "unbind",
                        Text = loc._("Unbind")
                    }),
                    new NativeMenuItem
                    {
                        Action = OnHeaderContextMenuClick,
                        Tag = "saveTemplate",
                        Text = loc._("Save as template")
                    },
                    (topMostMenuItem = new NativeMenuItem
                    {
                        IsCheckable = true,
                        Action = OnHeaderContextMenuClick,
                        Tag = "topMost",
                        Text = loc._("Always On Top")
                    })
                };
            }
        }

        /// <summary>
        /// Key events go to the active child and are dropped when there is none.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            ActivePlugin?.OnKeyDown(ev);
        }

        /// <summary>
        /// Forwards drag-over to the child under the mouse; outside every child the drop is refused
        /// by setting the effect to None.
        /// </summary>
        public override void OnDragOverNative(NativeDragEventArgs obj)
        {
            base.OnDragOverNative(obj);

            var plugin = childPlugins.Find(p => p.Window.Bounds.Contains(obj.MousePosition));

            if (plugin != null)
            {
                ((Plugin)plugin).OnDragOverNative(obj);
            }
            else
            {
                obj.Effects = NativeDragDropEffects.None;
            }
        }

        /// <summary>
        /// The drop goes to the child under the mouse, or to no child if the mouse is over none.
        /// </summary>
        public override void OnDragDrop(NativeDragEventArgs ev)
        {
            base.OnDragDrop(ev);

            ((Plugin)childPlugins.Find(p => p.Window.Bounds.Contains(ev.MousePosition)))?.OnDragDrop(ev);
        }
    }

    /// <summary>
    /// A child ID with the percentage margins read from saved settings.
    /// </summary>
    internal sealed class BindPanelChildItemLayoutInfo
    {
        public string ChildPluginID { get; set; }
        public NativeThickness MarginRelative { get; set; }
    }

    /// <summary>
    /// A child's relative and non-client margins, saved while it is in full-screen mode.
    /// </summary>
    internal sealed class BindChildPanelMarginInfo
    {
        public NativeThickness Margin { get; set; }
        public NativeThickness FixedMargin { get; set; }
    }
}
