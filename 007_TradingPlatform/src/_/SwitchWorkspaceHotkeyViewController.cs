/*
 * Extends the custom hotkey editor with a drop-down for choosing the workspace that a
 * switch-workspace hotkey targets. OnPopulate rebuilds an id-keyed map from the workspaces that
 * the hotkey information reports as available. It fills the drop-down from that map and preselects
 * the entry whose id matches the currently selected workspace. When the user picks an entry, its
 * id is looked up in the map, and the workspace's name, not its id, is stored on the hotkey
 * information.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using 넎;

namespace 냤
{
    internal class SwitchWorkspaceHotkeyViewController : CustomHotkeyViewController
    {
        private readonly TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection.SwitchWorkspaceCustomHotkeyInformation hotkeyInformation;
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.DropDownViewController workspacesDropDown;
        /// <summary>
        /// Keyed by workspace id; the drop-down items carry these ids as their values, which is how
        /// a selection is mapped back to a workspace.
        /// </summary>
        private readonly IDictionary<string, TradingPlatform.PresentationLayer.Plugins.IWorkspace> workspaces;

        public SwitchWorkspaceHotkeyViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection.SwitchWorkspaceCustomHotkeyInformation information, string parentId = null)
            : base(bindedObject, information, g.qf.냀넂(), parentId)
        {
            hotkeyInformation = information;
            workspaces = new Dictionary<string, TradingPlatform.PresentationLayer.Plugins.IWorkspace>();
            workspacesDropDown = new DropDownViewController(bindedObject, ElementId + g.qf.낟낗());
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            workspacesDropDown.Initialize();
            BindedObject.UpdateHtml(ElementId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.AddClass, g.qf.낟냕());
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            if (hotkeyInformation != null)
            {
                // Cleared on every populate so that workspaces no longer available drop out; a
                // duplicate id keeps the last workspace seen with it.
                workspaces.Clear();

                foreach (TradingPlatform.PresentationLayer.Plugins.IWorkspace workspace in hotkeyInformation.GetAvailableWorkspaces())
                {
                    workspaces[workspace.Id] = workspace;
                }

                PopulateWorkspaces();
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            workspacesDropDown.ValueChanged += OnWorkspaceChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            workspacesDropDown.ValueChanged -= OnWorkspaceChanged;
        }

        public override void Dispose()
        {
            base.Dispose();
            workspacesDropDown.Dispose();
        }

        private void OnWorkspaceChanged(ViewController _)
        {
            string selectedValue = workspacesDropDown.SelectedItem?.Value as string;

            // A null selection, or an id not found in the map, leaves the stored workspace name
            // unchanged.
            if (selectedValue != null && workspaces.TryGetValue(selectedValue, out var workspace))
            {
                hotkeyInformation.SelectedWorkspaceName = workspace.Name;
            }

            낰();
        }

        private void PopulateWorkspaces()
        {
            // With no available workspaces, the items and selection are left as they were, but the
            // drop-down is still populated.
            if (workspaces != null && workspaces.Count > 0)
            {
                workspacesDropDown.Items = workspaces.Values.Select(workspace => new ComboItem(workspace.Name, workspace.Id)).ToList();

                // A selected workspace that is not among the available ones makes FirstOrDefault
                // return null, so SelectedItem is set to null.
                if (hotkeyInformation.SelectedWorkspace != null)
                {
                    workspacesDropDown.SelectedItem = workspacesDropDown.Items.FirstOrDefault<ComboItem>(IsSelectedWorkspaceItem);
                }
            }

            workspacesDropDown.Populate();
        }

        private bool IsSelectedWorkspaceItem(ComboItem i)
        {
            // The item Value is the workspace id string typed as object, so the virtual Equals
            // compares string contents.
            return i.Value.Equals((object)hotkeyInformation.SelectedWorkspace.Id);
        }
    }
}
