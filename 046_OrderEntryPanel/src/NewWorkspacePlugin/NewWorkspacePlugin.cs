/*
 * Lets the user create a new workspace, either blank or based on a template file from the default
 * workspaces folder. Initialize builds view controllers for the name box, the template drop-down
 * and the Create and Cancel buttons; Populate fills them on each show, taking the name from the
 * "PARAMETER" argument and preselecting Blank. The Create button or Enter runs CreateWorkspace,
 * which queues its work through Window.InvokeAsync, sends an ApplicationCommandCreateWorkspace and
 * closes the window. Cancel or Escape closes the window without sending anything.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace NewWorkspacePlugin
{
    /// <summary>
    /// NewWorkspacePlugin plug-in.
    /// </summary>
    public class NewWorkspacePlugin : Plugin
    {
        private const string ID_COMOBO_BOX = "comboBox";
        private const string ID_TEXT_BOX = "textBox";
        private const string ID_CREATE_BUTTON = "create";
        private const string ID_CANCEL_BUTTON = "cancel";
        private const string BLANK = "Blank";
        private const string DEFAULT_NAME = "Workspace";

        private TextBoxViewController WorkspaceNameViewController;
        private DropDownViewController DefaultWorkspacesDropDown;
        private ButtonViewController createButton;
        private ButtonViewController cancelButton;

        public override Size DefaultSize => new Size(253, 204);

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "NewWorkspacePlugin",
                Title = "New workspace".Key(),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Disable,
                    PluginType = PluginType.Utility,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.None,
                    HeaderVisible = true
                }
            };
        }

        public override void Initialize()
        {
            base.Initialize();

            WorkspaceNameViewController = new TextBoxViewController(Window.Browser, ID_TEXT_BOX, false);
            WorkspaceNameViewController.Initialize();

            DefaultWorkspacesDropDown = new DropDownViewController(Window.Browser, ID_COMOBO_BOX);
            DefaultWorkspacesDropDown.Initialize();

            createButton = new ButtonViewController(Window.Browser, ID_CREATE_BUTTON);
            createButton.Initialize();
            createButton.Click += CreateButton_Click;

            cancelButton = new ButtonViewController(Window.Browser, ID_CANCEL_BUTTON);
            cancelButton.Initialize();
            cancelButton.Click += CancelButton_Click;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            WorkspaceNameViewController.Populate();
            // Null arguments or a missing "PARAMETER" leave the name text null.
            WorkspaceNameViewController.Text = args?.GetParam("PARAMETER")?.ToString();
            WorkspaceNameViewController.Focus();

            DefaultWorkspacesDropDown.Populate();
            DefaultWorkspacesDropDown.Items = GetWorkspaceItems();
            // Preselects Blank; with an empty list the selection is null, which CreateWorkspace
            // also treats as blank.
            DefaultWorkspacesDropDown.SelectedItem = DefaultWorkspacesDropDown.Items.FirstOrDefault(i => i.Title == NewWorkspacePlugin.BLANK);

            this.createButton.Populate();
            this.cancelButton.Populate();
        }

        public override void Localize()
        {
            base.Localize();
            this.Window.Browser.UpdateHtml("window_title_text", HtmlAction.ReplaceAll, "New workspace".Localize());
            this.Window.Browser.UpdateHtml("workspace_name:label", HtmlAction.ReplaceAll, "Name".Localize());
            this.Window.Browser.UpdateHtml("workspace_template:label", HtmlAction.ReplaceAll, "Template".Localize());
            this.createButton.Text = "Create".Localize().ToUpper();
            this.cancelButton.Text = "Cancel".Localize().ToUpper();
        }

        private List<ComboItem> GetWorkspaceItems()
        {
            // With no folder even the Blank item is absent, so CreateWorkspace finds no selection
            // and creates a blank workspace.
            if (!Directory.Exists(FilesHelper.PathDefaultsWorkspacesFolder))
                return new List<ComboItem>();

            // Every file in the folder becomes one item titled by its name without extension and
            // carrying its full path as value, so a file named Charts.dat shows as "Charts".
            var srcList = Directory.GetFiles(FilesHelper.PathDefaultsWorkspacesFolder);
            var items = new List<ComboItem>();

            items.Add(new ComboItem(NewWorkspacePlugin.BLANK, NewWorkspacePlugin.BLANK));

            foreach (var item in srcList)
                items.Add(new ComboItem(Path.GetFileNameWithoutExtension(item), item));

            // Sorting by title places Blank in alphabetical order among the templates rather than
            // always first.
            return items.OrderBy(i => i.Title).ToList();
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            this.Window.Close(PluginClosingContext.ForceClose);
        }

        private void CreateButton_Click(object sender, EventArgs e)
        {
            this.CreateWorkspace();
        }

        private void CreateWorkspace()
        {
            this.Window.InvokeAsync(() =>
            {
                // A missing selection or the Blank item sends a command with the name only and
                // shows a notification. A template sends the same command with BaseWorkspacePath
                // set to the file path and shows no notification.
                if (DefaultWorkspacesDropDown.SelectedItem == null || DefaultWorkspacesDropDown.SelectedItem.Title == NewWorkspacePlugin.BLANK)
                {
                    Application.Instance.SendCommand(new ApplicationCommandCreateWorkspace() { Name = WorkspaceNameViewController.Text });
                    Application.Instance.Notifications.ShowNotification("New workspace", "created", "ok", NativeWindowDefaultPositionType.ScreenCenter);
                }
                else
                {
                    Application.Instance.SendCommand(new ApplicationCommandCreateWorkspace() { BaseWorkspacePath = DefaultWorkspacesDropDown.SelectedItem.Value.ToString(), Name = WorkspaceNameViewController.Text });
                }
                
                this.Window.Close(PluginClosingContext.ForceClose);
                return false;
            });
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter and Escape are acted on here, but ev.Handled is not set, and base.OnKeyDown
            // still receives every key.
            switch (ev.Key)
            {
                case NativeKey.Enter:
                    this.CreateWorkspace();
                    break;
                case NativeKey.Escape:
                    this.Window.Close(PluginClosingContext.ForceClose);
                    break;
            }
            base.OnKeyDown(ev);
        }
    }
}
