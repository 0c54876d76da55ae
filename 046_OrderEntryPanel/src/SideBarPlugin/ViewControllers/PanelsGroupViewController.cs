/*
 * One side-bar group of plugin icons with an optional title header. Each populate disposes the
 * previous icons, sorts CurrentGroupPlugins and creates a hidable icon for each one. It wires
 * panel selection and favorites updates to every icon, and adds Hide and Show menu items to
 * non-renamable ones. Hide either marks the icon hidden or removes it, depending on
 * SideBarPlugin.ShowHiddenPluginsStatic, and reports the change through OnHiddenStatusChanged.
 * When every icon has been removed, the group deletes its own element. CurrentGroupPlugins must be
 * filled before Populate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SideBarPlugin.ViewControllers
{
    /// <summary>
    /// Payload of OnHiddenStatusChanged: Visible is false after Hide and true after Show.
    /// </summary>
    public class PluginAndVisibleState
    {
        public HidableIconControler Controller { get; set; }
        public bool Visible { get; set; }
    }

    /// <summary>
    /// Panels group header, shows group header name and indees all panels, which should be displated in this group
    /// </summary>
    internal class PanelsGroupViewController : CollapserViewController
    {
        private const string CSS_CLASS_NOHEADER = "noHeader";

        private readonly string GroupsOfPanelsId;
        private readonly string GroupTitleId;
        /// <summary>
        /// Stays at the enum's default value when the constructor receives a null group, and the
        /// header title then shows that default's description.
        /// </summary>
        public readonly PluginGroup pluginGroup;

        private readonly Action FavoritesUpdateAction;
        public List<HidableIconControler> PanelControllers { get; set; }
        internal List<IPluginInfoBase> CurrentGroupPlugins { get; private set; }
        public bool ShowHeader { get; set; }

        public event Action<PluginAndVisibleState> OnHiddenStatusChanged;
        internal event Action SelectPanel;
        public event Action<PanelsGroupViewController> OnCollapsedStateChanged;

        /// <summary>
        /// Raises the event after the base has updated the CSS class, for programmatic changes as
        /// well as header clicks.
        /// </summary>
        public override bool Collapsed
        {
            get
            {
                return base.Collapsed;
            }
            set
            {
                base.Collapsed = value;
                OnCollapsedStateChanged?.Invoke(this);
            }
        }
        internal PanelsGroupViewController(IHtmlBindable bindedObject, string templateName, PluginGroup? group, Action updateFavorites) :
            base(bindedObject, templateName)
        {
            GroupsOfPanelsId = ElementId + ":panels_container";
            GroupTitleId = ElementId + ":group_title";
            // Replaces the base default of the root id, so only clicks on the child header element
            // toggle the group; it is set before events are subscribed.
            GroupHeaderId = ElementId + ":header";

            if (group.HasValue)
                pluginGroup = group.Value;

            FavoritesUpdateAction = updateFavorites;
            ShowHeader = true;
            CurrentGroupPlugins = new List<IPluginInfoBase>();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            // Populate and Dispose both use this list, so Initialize must run before either.
            PanelControllers = new List<HidableIconControler>();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            if (ShowHeader)
            {
                // The group's description is passed through loc._ before being shown as the title.
                BindedObject.UpdateHtml(GroupTitleId, HtmlAction.SetValue, loc._(pluginGroup.GetDescription()));
                BindedObject.UpdateHtml(ElementId, HtmlAction.Remove, CSS_CLASS_NOHEADER);
            }
            else
            {
                BindedObject.UpdateHtml(ElementId, HtmlAction.Add, CSS_CLASS_NOHEADER);
            }

            // Clears the container and disposes the old icons, so repeated populates do not
            // duplicate them.
            ClearControllers();
            // Relies on the default comparison of the plugin info objects.
            CurrentGroupPlugins.Sort();
            foreach (var plugin in CurrentGroupPlugins)
            {
                var controller = new HidableIconControler(BindedObject, plugin, "plugin_large", GroupsOfPanelsId);
                controller.PluginClick += (sender, e) => SelectPanel?.Invoke();
                // Renamable plugins get no Hide or Show items.
                if (!(plugin is IPluginInfoBaseRenamable))
                {
                    // Items are built each time the menu is requested, so Hide is offered only for
                    // a visible, not hidden icon, and Show only for a hidden one.
                    controller.GetExternalMenuItems = arg =>
                    {
                        var result = new List<NativeMenuItem>
                        {
                            new NativeMenuItem()
                            {
                                Text = loc._("Hide"),
                                Action = a =>
                                {
                                    // When hidden plugins are displayed, the icon stays on the
                                    // panel but is marked hidden; otherwise it is removed.
                                    if(SideBarPlugin.ShowHiddenPluginsStatic)
                                        controller.IsHidden = true;
                                    else
                                        controller.Remove();
                                    OnHiddenStatusChanged?.Invoke(new PluginAndVisibleState() { Controller = controller, Visible = false });
                                },
                                Visible = controller.Visible && !controller.IsHidden
                            },
                            new NativeMenuItem()
                            {
                                Text = loc._("Show"),
                                Action = a =>
                                {
                                    controller.IsHidden = false;
                                    OnHiddenStatusChanged?.Invoke(new PluginAndVisibleState() { Controller = controller, Visible = true });
                                },
                                Visible = controller.IsHidden
                            }
                        };

                        return result;
                    };
                }
                controller.Initialize();
                controller.Populate();
                // Favorites updates from any icon call the single action passed to the
                // constructor.
                controller.UpdateFavoritePlugins += FavoritesUpdateAction;
                // Checks this group's icons when the event fires; with 3 icons, removing the third
                // leaves no unremoved ones and the group deletes its element.
                controller.OnRemoveRequested += () =>
                {
                    IEnumerable<HidableIconControler> notRemovedPanels = PanelControllers.Where((c) => !c.IsRemoved);
                    if (!notRemovedPanels.Any())
                        Remove();
                };
                PanelControllers.Add(controller);
            }
        }

        private void ClearControllers()
        {
            BindedObject.UpdateHtml(GroupsOfPanelsId, HtmlAction.SetValue, string.Empty);
            // Each child is disposed before the list is cleared, so none keeps handlers on the
            // emptied container.
            foreach (var item in PanelControllers)
                item.Dispose();
            PanelControllers.Clear();
        }

        public override void Dispose()
        {
            // Children are disposed before the base, while the group's element ids are still
            // valid.
            ClearControllers();
            base.Dispose();
        }

        private void Remove()
        {
            // Deletes the group's element from the page; the controller itself is not disposed
            // here.
            BindedObject.UpdateHtml(ElementId, HtmlAction.Delete, string.Empty);
        }
    }
}
