/*
 * Hosts several child plugin windows inside one panel as tabs: a tab-strip renderer shows one tab
 * per child, and only the active child's window is visible. Children arrive through Populate,
 * either as a list when the group is first filled or as a single plugin or group added later. Each
 * child passes through AttachChildsAction, which reparents it, sets its margins, restyles it and
 * adds a tab with event subscriptions; SetPluginInBindState(false) undoes the tab and subscription
 * part. childPlugins and the toolbar items are kept in step through the tab Tag, and tab clicks,
 * closes, drags and reorders all route back to the child list. When a removal leaves one child,
 * the group unbinds and closes its own window.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace BindPanel
{
    /// <summary>
    /// Tab container; the ISupportPaging members MoveNext and MovePrevious step through the tabs in
    /// toolbar order.
    /// </summary>
    public class GroupPanel : ContainerPlugin, IContainerPlugin, ISupportPaging
    {
        /// <summary>
        /// CSS class toggled on the child's "panel" HTML element by UpdateChildPanelStyle: added
        /// while the child is grouped and not full screen, removed otherwise.
        /// </summary>
        private const string IN_GROUP = "inGroup";

        /// <summary>
        /// Client rectangle derived in FitBindPanelWindow from the outer rectangle, using the
        /// 40-pixel header offset and a 3-pixel inflate or inset.
        /// </summary>
        private Rectangle bindPanelClientRectangle;

        /// <summary>
        /// Outer rectangle recorded by FitBindPanelWindow: the group window's own bounds for a
        /// menu-created group, otherwise the first child's bounds.
        /// </summary>
        private Rectangle bindPanelRectangle;

        /// <summary>
        /// Backing field; assigning through ActivePlugin also syncs tab selection and child
        /// visibility, while RemovePluginFromGroup and the drag handlers read the field directly.
        /// </summary>
        private IPlugin activePlugin;

        /// <summary>
        /// Reassigned every time HeaderContextMenuItems is read, so ShowContextMenu adjusts the
        /// most recently built items; both stay null until the menu is first built.
        /// </summary>
        private NativeMenuItem createBindMenuItem;
        private NativeMenuItem ungroupMenuItem;

        /// <summary>
        /// When true, the toolbar margin and every child's top margin are shifted up by 3 pixels.
        /// </summary>
        private bool inBind;

        /// <summary>
        /// Gets or sets the active plugin.
        /// </summary>
        /// <value>
        /// The active plugin.
        /// </value>
        public IPlugin ActivePlugin
        {
            get
            {
                return activePlugin;
            }
            set
            {
                activePlugin = value;
                // Marks exactly the tab whose Tag is the new plugin as selected; the cast assumes
                // every toolbar item is a ToolBarRendererGroupPanelItem, and assigning null
                // deselects all tabs.
                toolBarRenderer.Items.ForEach(p => ((ToolBarRendererGroupPanelItem)p).Selected = p.Tag == value);
                // Visibility is switched on the window's thread; only the active child stays
                // visible, so a null value hides every child.
                base.Window.InvokeAsync<bool>(() =>
                {
                    for (var index = 0; index < childPlugins.Count; index++)
                    {
                        childPlugins[index].Window.Layout.Visible = childPlugins[index] == activePlugin;
                    }
                    return true;
                });
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [in bind].
        /// </summary>
        /// <value><c>true</c> if [in bind]; otherwise, <c>false</c>.</value>
        public bool InBind
        {
            get
            {
                return inBind;
            }
            set
            {
                inBind = value;
                // Child margins depend on inBind, so they are recomputed for every child.
                childPlugins.ForEach(p => SetRelativeMarginTypeForPlugin(p, this));
            }
        }

        /// <summary>
        /// Gets the information.
        /// </summary>
        /// <returns>PluginInfo.</returns>
        public static PluginInfo GetInfo()
        {
            // Registration metadata: rendered from tabbedLayout.html, binds only inside its parent
            // window, accepts drops and shows no full-screen button.
            return new PluginInfo
            {
                Name = "GroupPanel",
                Title = "Group",
                FolderName = "BindPanel",
                IconName = "icon_group.ico",
                TemplateName = "tabbedLayout.html",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    PluginType = PluginType.Panel,
                    WindowBehavior = NativeWindowBehavior.Regular,
                    StickingEnabled = StickyWindowBehavior.OnMove,
                    BindingBehaviour = BindingBehaviour.OnlyInParentWindow,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.AtParentWindowCenter,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.FitContent,
                    BrowserUsageType = BrowserUsageType.RenderingOnly,
                    AllowDrop = true,
                    AllowFullScreenButton = false
                }
            };
        }
        /// <summary>
        /// Settings key that decides whether closing the group asks for confirmation.
        /// </summary>
        protected override string CloseConfirmSettingName
        {
            get
            {
                return "ConfirmGroupClose";
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="GroupPanel"/> class.
        /// </summary>
        public GroupPanel()
        { }

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        [SuppressMessage("ReSharper", "PossibleNullReferenceException")]
        public override void Initialize()
        {
            // The base initializes first; the toolbar must exist before any child attaches,
            // because SetPluginInBindState adds tab items to it.
            base.Initialize();
            InitializeToolbar();
        }

        private GroupPanelTabsRenderer toolBarRenderer;
        /// <summary>
        /// Populates the child plugin items.
        /// </summary>
        /// <param name="args">The args.</param>
        [SuppressMessage("ReSharper", "PossibleNullReferenceException")]
        [SuppressMessage("ReSharper", "ForCanBeConvertedToForeach")]
        public override void Populate(PluginParameters args = null)
        {
            // An empty group is being filled for the first time; otherwise a single plugin is
            // added to existing tabs.
            if (childPlugins.Count == 0)
            {
                // A list under "PARAMETER" holds the plugins to group; nested groups are flattened
                // so that no group ends up inside another.
                if (args?.GetParam("PARAMETER") is List<IPlugin> setupToBind)
                {
                    List<IPlugin> toBind = new List<IPlugin>();
                    for (int i = 0; i < setupToBind.Count; i++)
                    {
                        // A nested group hands over its children and is dissolved with
                        // Unbind(false), which closes it without correcting child positions.
                        if (setupToBind[i] is GroupPanel gp)
                        {
                            toBind.AddRange(gp.childPlugins);
                            gp.Unbind(false);
                        }
                        else
                        {
                            toBind.Add(setupToBind[i]);
                        }
                    }

                    // FitBindPanelWindow replaces childPlugins with the flattened list and sizes
                    // the window; AttachChilds then reparents each child and builds its tab.
                    FitBindPanelWindow(toBind);

                    AttachChilds();
                }
                // The restore path, driven by childIDtoRestore, also attaches children through
                // AttachChilds.
                if (childIDtoRestore != null)
                {
                    AttachChilds();
                }
            }
            else
            {
                if (args?.GetParam("PARAMETER") is IPlugin pluginParam)
                {
                    // The merged group's child list reference is captured before Unbind(false)
                    // closes that group, and each of its children is then added here.
                    if (pluginParam is GroupPanel gp)
                    {
                        var plugins = gp.childPlugins;
                        gp.Unbind(false);
                        for (int i = 0; i < plugins.Count; i++)
                        {
                            // AddPluginToGroup ignores duplicates except to activate them, so
                            // merging never creates two tabs for one plugin.
                            AddPluginToGroup(plugins[i]);
                        }
                    }
                    else
                        AddPluginToGroup(pluginParam);
                }

            }
        }

        protected override void AttachChilds()
        {
            // The base attaches first; each child then gets its parent, margins and tab, and the
            // first child becomes active only when nothing is active yet.
            base.AttachChilds();
            for (var index = 0; index < childPlugins.Count; index++)
            {
                AttachChildsAction(childPlugins[index]);
            }
            if (ActivePlugin == null && childPlugins.Count > 0)
                ActivePlugin = childPlugins[0];
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (toolBarRenderer != null)
            {
                // The tab strip is pinned to the top at 30 pixels high; in bind mode it moves up 3
                // pixels, matching the -3 used for the children's top margin.
                if (InBind)
                    toolBarRenderer.Layout.Margin = NonClientMargin.AddTop(-3);
                else
                    toolBarRenderer.Layout.Margin = NonClientMargin;

                toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                toolBarRenderer.Layout.Height = 30;
            }
        }

        /// <summary>
        /// Attaches the childs Action.
        /// </summary>
        /// <param name="childPlugin">The child plugin.</param>
        private void AttachChildsAction(IPlugin childPlugin)
        {
            // Order matters: reparent, set margins, then restyle and create the tab;
            // UpdateAllowCloseTab runs last because it finds nothing until the tab exists.
            Application.Instance.SendCommand(new ApplicationCommandSetParent
            {
                Plugin = childPlugin,
                Parent = this
            });
            SetRelativeMarginTypeForPlugin(childPlugin, this);
            SetPluginInBindState(childPlugin, true);
            UpdateAllowCloseTab(childPlugin);
        }

        public override bool HeaderVisible {
            get { return base.HeaderVisible; }
            set {
                // The group header height enters each child's top margin, so margins are
                // recomputed when it toggles.
                base.HeaderVisible = value;
                childPlugins.ForEach(p => SetRelativeMarginTypeForPlugin(p, this));
            }
        }

        /// <summary>
        /// Top margin starts at 3, subtracts 3 in bind mode when not full screen, and adds 20 for
        /// the tab strip and 20 more for a visible group header unless full screen. For example,
        /// bound with a visible header gives 3-3+20+20 = 40 on top and 3 on the other sides, while
        /// full screen gives 3 on top. The child must be a Plugin because of the cast.
        /// </summary>
        private static void SetRelativeMarginTypeForPlugin(IPlugin childPlugin, GroupPanel groupPanel)
        {
            bool fullScreen = ((Plugin)childPlugin).FullScreenMode;
            childPlugin.Window.Layout.SetRelativeMarginType(new NativeThickness(0), groupPanel.Window, new NativeThickness(3).AddTop(groupPanel.inBind && !fullScreen ? -3 : 0).AddTop(fullScreen ? 0 : 20).AddTop(groupPanel.HeaderVisible && !fullScreen ? 20 : 0));
        }

        protected override void FitBindPanelWindow(List<IPlugin> allPlugins)
        {
            //GroupPanel was opened from menu
            if (CreationType == PluginCreationType.New)
            {
                // Menu-created group: its own bounds are the outer rectangle, and the client area
                // moves down 40, shrinks by 40, then insets 3 on each side. For example,
                // (0,0,400,300) becomes (0,40,400,260) and then (3,43,394,254).
                childPlugins = new List<IPlugin>(allPlugins);
                var rec = this.Window.Bounds;
                this.bindPanelRectangle = rec;
                rec.Y += 40;
                rec.Height -= 40;
                rec.Inflate(-3, -3);
                this.bindPanelClientRectangle = rec;
                return;
            }

            //GroupPanel was resized to fit the inner childs
            var groupPanelRectangle = allPlugins[0].Window.Bounds;

            this.bindPanelRectangle = groupPanelRectangle;
            childPlugins = new List<IPlugin>(allPlugins);
            groupPanelRectangle.Y -= 40;
            groupPanelRectangle.Height += 40;
            groupPanelRectangle.Inflate(3, 3);
            this.bindPanelClientRectangle = groupPanelRectangle;
            Window.Position = this.bindPanelRectangle.Location;
            Window.Size = this.bindPanelRectangle.Size;
        }

        private void UpdateChildPanelStyle(IPlugin pluginParam, bool inBind)
        {
            if (pluginParam is Plugin plugin)
            {
                // A grouped child hides its control box; its header and border stay hidden unless
                // it is in full-screen mode.
                plugin.ControlBoxVisible = !inBind;
                plugin.HeaderVisible = (!inBind || plugin.FullScreenMode);
                plugin.BorderVisible = (!inBind || plugin.FullScreenMode);

                plugin.Window.Browser?.UpdateHtml("panel", inBind && !plugin.FullScreenMode ? HtmlAction.Add : HtmlAction.Remove, IN_GROUP);
            }
        }

        private void SetPluginInBindState(IPlugin pluginParam, bool inBind)
        {
            // The style is updated in both directions; the tab and subscriptions follow.
            UpdateChildPanelStyle(pluginParam, inBind);
            if (inBind)
            {
                // The Tag links the tab to its plugin and is what GetToolBarItemByPlugin, the
                // ActivePlugin setter and tab reordering match on.
                var tabItem = new ToolBarRendererGroupPanelItem()
                {
                    Tag = pluginParam,
                    Text = ((Plugin)pluginParam).TitleWithDetails,
                    IsSimulated = ((Plugin)pluginParam).isSimulated,
                    SimulationText = ((Plugin)pluginParam).SimulationText,
                    DelayValueMs = ((Plugin)pluginParam).CaptionRenderer == null ? 0 : ((Plugin)pluginParam).CaptionRenderer.DelayValueMs
                };
                // The mouse-down and close handlers identify the child by its plugin ID.
                tabItem.OnMouseDown += () => this.ClickOnTabItem(pluginParam.ID, null);
                tabItem.OnActionMouseClick += () =>
                {
                    if (pluginParam is Plugin plugin)
                    {
                        plugin.ShowHeaderContextMenu();
                    }
                };
                tabItem.OnCloseMouseClick += () => this.ClickOnRemoveTab(pluginParam.ID, null);
                toolBarRenderer.AddItem(tabItem);
                ((Plugin)pluginParam).OnTitleChanged += this.GroupPanel_OnTitleChanged;
                ((Plugin)pluginParam).OnSimulationStateChanged += this.GroupPanel_OnSimulationStateChanged;
                ((Plugin)pluginParam).OnDelayStateChanged += this.GroupPanel_OnDelayStateChanged;
                ((Plugin)pluginParam).OnFullScreenModeChanged += this.GroupPanel_OnFullScreenChanged;
                // One ColorUpdated subscription is added per attached child and one removed per
                // detached child, so the counts stay matched.
                Application.Instance.Linking.ColorUpdated += this.LinkingOnColorUpdated;
                if (pluginParam is ILinkable linkable)
                {
                    tabItem.LinkingColor = linkable.LinkingState.SelectedColor;
                    linkable.LinkingStateChanged += this.LinkableOnLinkingStateChanged;
                }
                // Syncs the simulation fields again through the shared update path.
                UpdateSymulationState(pluginParam as Plugin);
            }
            else
            {
                // On unbind the tab is removed, each subscription made above is undone, and the
                // child takes the group window's bounds so it appears where the group was.
                var tabItem = GetToolBarItemByPlugin(pluginParam);
                if (tabItem != null)
                {
                    toolBarRenderer.RemoveItem(tabItem);
                }

                ((Plugin)pluginParam).OnTitleChanged -= this.GroupPanel_OnTitleChanged;
                ((Plugin)pluginParam).OnSimulationStateChanged -= this.GroupPanel_OnSimulationStateChanged;
                ((Plugin)pluginParam).OnDelayStateChanged -= this.GroupPanel_OnDelayStateChanged;
                ((Plugin)pluginParam).OnFullScreenModeChanged -= this.GroupPanel_OnFullScreenChanged;
                Application.Instance.Linking.ColorUpdated -= this.LinkingOnColorUpdated;
                if (pluginParam is ILinkable linkable)
                {
                    linkable.LinkingStateChanged -= this.LinkableOnLinkingStateChanged;
                }
                pluginParam.Window.Bounds = Window.Bounds;
                toolBarRenderer.BGisDirty();
            }
        }

        /// <summary>
        /// Entering or leaving full screen changes the child's margins, header and border; any
        /// exception is logged rather than propagated.
        /// </summary>
        [SuppressMessage("ReSharper", "ExceptionNotDocumented")]
        private void GroupPanel_OnFullScreenChanged(IPlugin obj)
        {
            try
            {
                SetRelativeMarginTypeForPlugin(obj, this);
                UpdateChildPanelStyle(obj, true);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void LinkableOnLinkingStateChanged(object sender, LinkingEntityEventArgs e)
        {
            // Recolors only the tab of the plugin whose linking state changed.
            var item = this.GetToolBarItemByPlugin(sender as IPlugin);
            if (item != null)
            {
                item.LinkingColor = e.LinkingColor;
            }
        }

        private void LinkingOnColorUpdated(object sender, LinkingEventArgs e)
        {
            // A null color is ignored; otherwise every tab whose linkable child uses the updated
            // color redraws its text color.
            if (e.LinkingColor == null)
            {
                return;
            }
            foreach (ToolBarRendererGroupPanelItem item in toolBarRenderer.Items.OfType<ToolBarRendererGroupPanelItem>())
            {
                if (item.Tag is ILinkable linkable)
                {
                    if (linkable.LinkingState.SelectedColor == e.LinkingColor)
                    {
                        item.UpdateTextColor();
                    }
                }
            }
        }
        /// <summary>
        /// Handles the OnTitleChanged event of the Plugin control.
        /// </summary>
        /// <param name="plugin">The plugin.</param>
        private void GroupPanel_OnTitleChanged(Plugin plugin)
        {
            // A title change updates the tab text and requests a toolbar redraw, then refreshes
            // the simulation fields.
            var tabItem = GetToolBarItemByPlugin(plugin);
            if (tabItem != null)
            {
                tabItem.Text = plugin.TitleWithDetails;
                toolBarRenderer.BGisDirty();
            }
            this.UpdateSymulationState(plugin);
        }

        private void GroupPanel_OnSimulationStateChanged(Plugin obj)
        {
            this.UpdateSymulationState(obj);
        }

        private void UpdateSymulationState(Plugin plugin)
        {
            // Null guard, because callers may pass the result of an as-cast to Plugin.
            if (plugin == null)
            {
                return;
            }

            var tabItem = GetToolBarItemByPlugin(plugin);
            if (tabItem != null)
            {
                tabItem.IsSimulated = plugin.isSimulated;
                tabItem.SimulationText = plugin.SimulationText;
                toolBarRenderer.BGisDirty();
            }
        }

        /// <summary>
        /// Copies the caption renderer's delay into the tab and redraws.
        /// </summary>
        private void GroupPanel_OnDelayStateChanged(Plugin plugin)
        {
            if (plugin == null)
            {
                return;
            }

            var tabItem = GetToolBarItemByPlugin(plugin);
            if (tabItem != null)
            {
                tabItem.DelayValueMs = plugin.CaptionRenderer.DelayValueMs;
                toolBarRenderer.BGisDirty();
            }
        }

        /// <summary>
        /// Unbinds the specified correct position whether to correct position.
        /// </summary>
        /// <param name="correctPosition">if set to <c>true</c> [correct position].</param>
        protected override void Unbind(bool correctPosition = true)
        {
            // Each child is made visible again, since inactive tabs were hidden, then reparented
            // to no window and has its tab removed. With correctPosition, every child except the
            // first (i > 0) gets a position correction, so for three children the first stays at
            // the group's bounds and the other two are corrected; the group window closes
            // afterwards.
            for (int i = 0; i < childPlugins.Count; i++)
            {
                IPlugin pluginToRemove = childPlugins[i];
                pluginToRemove.Window.Layout.Visible = true;
                Application.Instance.SendCommand(new ApplicationCommandSetParent
                {
                    Plugin = pluginToRemove,
                    Parent = null
                });

                SetPluginInBindState(pluginToRemove, false);

                if (i > 0 & correctPosition == true)
                    Application.Instance.SendCommand(new ApplicationCommandCorrectPosition()
                    {
                        Plugin = pluginToRemove
                    });
            }
            Window.Close(PluginClosingContext.Default);
        }

        [SuppressMessage("ReSharper", "UnusedMember.Local")]
        private void AddPluginToGroup(IPlugin plugin)
        {
            if (plugin == null)
            {
                return;
            }

            // A plugin that is already present is only activated, so no duplicate tab appears.
            if (childPlugins.Contains(plugin))
            {
                ActivePlugin = plugin;
                return;
            }

            childPlugins.Add(plugin);
            AttachChildsAction(plugin);
            ActivePlugin = plugin;
        }

        private void RemovePluginFromGroup(IPlugin plugin, TabbedGridPanelExcludingChildType excludingChildType)
        {
            if (plugin == null)
            {
                return;
            }

            // The index is taken before removal, so the child that slides into that index, or the
            // new last one, becomes active. For A,B,C with B active, removing B leaves [A,C] and
            // min(1,1)=1 selects C; removing an active C gives min(1,2)=1 and selects B.
            var pluginIndex = childPlugins.IndexOf(plugin);
            childPlugins.Remove(plugin);
            if (activePlugin == plugin)
            {
                pluginIndex = Math.Min(childPlugins.Count - 1, pluginIndex);
                ActivePlugin = childPlugins[pluginIndex];
            }

            switch (excludingChildType)
            {
                // Closing a tab removes its tab item; if only one child remains, the group
                // dissolves and closes.
                case TabbedGridPanelExcludingChildType.Closing:
                    SetPluginInBindState(plugin, false);

                    if (childPlugins.Count == 1)
                    {
                        Unbind(true);
                    }
                    break;
                case TabbedGridPanelExcludingChildType.ExcludeAndMoving:

                    // The dragged-out child keeps the group window's size and is placed so the
                    // pointer sits 50 by 10 pixels inside it, matching the StartMoving offset
                    // below.
                    var rec = Window.Bounds;
                    rec.Location = new Point(Window.Mouse.Position.X - 50, Window.Mouse.Position.Y - 10);

                    Application.Instance.SendCommand(new ApplicationCommandSetParent
                    {
                        Plugin = plugin,
                        Parent = null
                    });

                    // SetPluginInBindState(false) sets the bounds to the group window's; they are
                    // overwritten with rec afterwards, so this order must stay.
                    SetPluginInBindState(plugin, false);

                    if (childPlugins.Count == 1)
                    {
                        // With one child left, unbinding waits until the drag ends or the window
                        // deactivates instead of happening mid-drag.
                        OnRemoveLastPanel(plugin);
                    }

                    plugin.Window.Bounds = rec;
                    plugin.Window.Show(null, false);
                    plugin.Window.StartMoving(new Point(50, 10));
                    break;
            }
        }

        [SuppressMessage("ReSharper", "ExplicitCallerInfoArgument")]
        private void OnRemoveLastPanel(IPlugin p)
        {
            p.Window.EndMovingWindow += this.CheckGroupAfterProcessingWindow;
            p.Window.DeactivatedNative += this.CheckGroupAfterProcessingWindow;
        }

        private void CheckGroupAfterProcessingWindow(INativeWindow obj)
        {
            // Both handlers are removed first so the check runs once, whichever event fires first;
            // the count is then checked again before unbinding.
            obj.EndMovingWindow -= this.CheckGroupAfterProcessingWindow;
            obj.DeactivatedNative -= this.CheckGroupAfterProcessingWindow;
            try
            {
                if (childPlugins.Count == 1)
                {
                    Unbind(true);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        protected override void OnLockedChanged()
        {
            base.OnLockedChanged();
            // Locking changes whether tabs may be closed.
            childPlugins.ForEach(this.UpdateAllowCloseTab);
        }

        protected override void OnChildModeChanged()
        {
            base.OnChildModeChanged();
            // Child mode also changes whether tabs may be closed.
            childPlugins.ForEach(this.UpdateAllowCloseTab);
        }

        private void UpdateAllowCloseTab(IPlugin plugin)
        {
            var tabItem = GetToolBarItemByPlugin(plugin);
            if (tabItem != null)
            {
                // Tabs show a close button only when the workspace is neither locked nor in child
                // mode.
                tabItem.AllowClose = (!Locked && !ChildMode);
            }
        }

        [SuppressMessage("ReSharper", "ExplicitCallerInfoArgument")]
        protected override List<NativeMenuItem> HeaderContextMenuItems
        {
            get
            {
                // A new list is built on every read; the Tag strings identify the chosen action
                // for OnHeaderContextMenuClick.
                return new List<NativeMenuItem>()
                {
                    new NativeMenuItem()
                    {
                        Action = OnHeaderContextMenuClick,
                        Tag = "rename",
                        Text = "Rename".loc()
                    },
                    (this.ungroupMenuItem = new NativeMenuItem()
                    {
                        Action = OnHeaderContextMenuClick,
                        Tag = "unbind",
                        Text = "Ungroup".loc()
                    }),
                    (this.createBindMenuItem = new NativeMenuItem()
                    {
                        Action = OnHeaderContextMenuClick,
                        Tag = "createBind",
                        Text = "Create bind".loc()
                    }),
                    new NativeMenuItem()
                    {
                        Action = OnHeaderContextMenuClick,
                        Tag = "saveTemplate",
                        Text = "Save as template".loc()
                    },
                    (this.topMostMenuItem = new NativeMenuItem()
                    {
                        IsCheckable = true,
                        Action = OnHeaderContextMenuClick,
                        Tag = "topMost",
                        Text = "Always On Top".loc()
                    })
                };
            }
        }

        [SuppressMessage("ReSharper", "ExplicitCallerInfoArgument")]
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // "Create bind" is hidden while locked, and "Ungroup" is hidden while locked or in
            // child mode, before the base shows the menu.
            if (this.createBindMenuItem != null)
            {
                this.createBindMenuItem.Visible = !Locked;
            }

            if (this.ungroupMenuItem != null)
            {
                this.ungroupMenuItem.Visible = (!Locked && !ChildMode);
            }
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Called when [key down].
        /// </summary>
        /// <param name="ev">The ev.</param>
        [SuppressMessage("ReSharper", "ExplicitCallerInfoArgument")]
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Keys go only to the active child.
            ActivePlugin?.OnKeyDown(ev);
        }

        private ToolBarRendererGroupPanelItem GetToolBarItemByPlugin(IPlugin plugin)
        {
            // Matches tabs by plugin reference stored in Tag.
            return toolBarRenderer.Items.Find(p => ((ToolBarRendererGroupPanelItem)p).Tag == plugin) as ToolBarRendererGroupPanelItem;
        }

        private void ClickOnTabItem(string elem, object arg)
        {
            // elem is a plugin ID; an ID with no match sets ActivePlugin to null, which hides
            // every child.
            ActivePlugin = childPlugins.Find(p => p.ID == elem);
        }

        private void ClickOnTabHeaderContextMenu(string elem, object arg)
        {
            if (ActivePlugin is Plugin plugin)
            {
                plugin.ShowHeaderContextMenu();
            }
        }

        private void ClickOnRemoveTab(string elem, object arg)
        {
            // Any ":tabclose" suffix is stripped from the ID; the child is activated and closed,
            // and its removal runs in the close callback with the Closing type.
            ActivePlugin = childPlugins.Find(p => p.ID == elem.Replace(":tabclose", string.Empty));
            this.activePlugin?.Close(() => RemovePluginFromGroup(activePlugin, TabbedGridPanelExcludingChildType.Closing), PluginClosingContext.CloseButtonClick);
        }

        [SuppressMessage("ReSharper", "PossibleNullReferenceException")]
        public override void OnDragOverNative(NativeDragEventArgs obj)
        {
            // Drag-over is forwarded to the active child after the base handles it.
            base.OnDragOverNative(obj);
            ((Plugin)activePlugin)?.OnDragOverNative(obj);
        }

        [SuppressMessage("ReSharper", "PossibleNullReferenceException")]
        public override void OnDragDrop(NativeDragEventArgs ev)
        {
            // Drops are forwarded to the active child after the base handles it.
            base.OnDragDrop(ev);
            ((Plugin)activePlugin)?.OnDragDrop(ev);
        }

        private void InitializeToolbar()
        {
            // The tab strip renders on the group window with 2 pixels of top padding; dragging a
            // tab outside or reordering tabs raises the events handled below.
            toolBarRenderer = new GroupPanelTabsRenderer(Window);
            toolBarRenderer.Initialize();
            toolBarRenderer.Padding = new NativeThickness(0, 2, 0, 0);
            toolBarRenderer.OnDragOutside += ToolBarRenderer_OnDragOutside;
            toolBarRenderer.OnTabMoved += this.ToolBarRenderer_OnTabMoved;
        }

        private void ToolBarRenderer_OnTabMoved()
        {
            try
            {
                // Maps each plugin to its new tab position and re-sorts childPlugins to match, so
                // list order and tab order agree; a child with no tab causes a lookup exception,
                // which is logged.
                var indexes = new Dictionary<IPlugin, int>();
                for (int i = 0; i < toolBarRenderer.Items.Count; i++)
                {
                    indexes[(IPlugin)toolBarRenderer.Items[i].Tag] = i;
                }

                this.childPlugins = this.childPlugins.OrderBy(p => indexes[p]).ToList();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        [SuppressMessage("ReSharper", "ExplicitCallerInfoArgument")]
        private void ToolBarRenderer_OnDragOutside(ToolBarRendererBaseItem obj)
        {
            if (obj == null)
            {
                return;
            }

            // In child mode a tab cannot be dragged out; when locked, a notification is shown
            // instead.
            if (ChildMode)
            {
                return;
            }

            if (Locked)
            {
                Application.Instance.Notifications.ShowNotification("Workspace", "locked", "locked", NativeWindowDefaultPositionType.AtScreenCenter);
                return;
            }

            if (obj.Tag is IPlugin plugin)
            {
                this.RemovePluginFromGroup(plugin, TabbedGridPanelExcludingChildType.ExcludeAndMoving);
            }
        }

        public void MoveNext()
        {
            try
            {
                // Activates the tab after the active one in toolbar order; at the last tab nothing
                // happens, with no wrap-around.
                var item = toolBarRenderer.Items.FirstOrDefault(i => i.Tag == this.ActivePlugin);
                if (item != null && item != toolBarRenderer.Items.Last())
                {
                    this.ActivePlugin = toolBarRenderer.Items[toolBarRenderer.Items.IndexOf(item) + 1].Tag as IPlugin;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public void MovePrevious()
        {
            try
            {
                // Activates the tab before the active one; at the first tab nothing happens.
                var item = toolBarRenderer.Items.FirstOrDefault(i => i.Tag == this.ActivePlugin);
                if (item != null && item != toolBarRenderer.Items.First())
                {
                    this.ActivePlugin = toolBarRenderer.Items[toolBarRenderer.Items.IndexOf(item) - 1].Tag as IPlugin;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

    }
}
