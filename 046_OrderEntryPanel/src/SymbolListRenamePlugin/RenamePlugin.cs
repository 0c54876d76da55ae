/*
 * Shows a small dialog that renames an IRenamable item. Populate takes the item, an optional
 * window title, a callback and a label from the parameters. The text is then checked against the
 * item's IsNameAllowed on every change, which enables Save only for an accepted name and shows the
 * returned message as the field's error and tooltip. Saving, by the button or by Enter while Save
 * is enabled, writes the text into the item's Name, closes the window and then passes the item to
 * the callback.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using System;
using System.Drawing;

namespace SymbolListRenamePlugin
{
    public class RenamePlugin : Plugin
    {
        /// <summary>
        /// Holds a localization key that LocalizeNewNameLabel translates each time, so the default
        /// label follows language changes.
        /// </summary>
        private readonly string NEW_NAME = loc.key("New name");

        private TextBoxViewController newNameController;
        private ButtonViewController saveController;
        private ButtonViewController cancelController;

        private IRenamable renamingItem;

        private Action<IRenamable> callback;

        /// <summary>
        /// Kept so that Localize can translate the caller's label again later.
        /// </summary>
        private string newNameLabel;
        private const string CLASS_ERROR = "error";

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "RenamePlugin",
                Title = loc.key("Rename"),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.WINDOW_AT_SAME_LOCATION,
                    PluginType = PluginType.WINDOW,
                    WindowBehavior = NativeWindowBehavior.SIMPLE,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Owner
                }
            };
        }

        public override Size DefaultSize => new(255, 169);

        public override void Initialize()
        {
            base.Initialize();
            
            this.newNameController =
                new TextBoxViewController(base.Window.Browser, "new-name", true);
            this.newNameController.Initialize();
            this.newNameController.ValueChanged += NewNameController_ValueChanged;

            this.saveController =
                new ButtonViewController(this.Window.Browser, "save");
            this.saveController.Initialize();
            this.saveController.Click += SaveController_Click;

            this.cancelController =
                new ButtonViewController(this.Window.Browser, "cancel");
            this.cancelController.Initialize();
            this.cancelController.Click += CancelController_Click;
        }
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Without a renamable item Populate stops here, so the title, callback and label are
            // not applied and the field keeps its current text.
            this.renamingItem = args?.GetParam("PARAMETER") as IRenamable;
            if (this.renamingItem == null)
            {
                return;
            }

            this.CustomTitle = args?.GetParam("TITLE") as string;

            this.callback = args?.GetParam("CALLBACK") as Action<IRenamable>;

            this.newNameLabel = args?.GetParam("TEXT") as string;
            // An empty or missing TEXT falls back to the default "New name" label.
            LocalizeNewNameLabel(this.newNameLabel);

            // This runs before the field is filled with the current name, so the check applies to
            // whatever the field holds at this point.
            ValidateName();

            this.newNameController.Text = this.renamingItem.Name;
            this.newNameController.Focus();
        }

        public override void Localize()
        {
            base.Localize();
            LocalizeNewNameLabel(this.newNameLabel);
            this.saveController.Text = loc._("Save").ToUpper();
            this.cancelController.Text = loc._("Cancel").ToUpper();
        }
        public void LocalizeNewNameLabel(string label = null)
        {
            // Caller labels are passed through loc._ as well, so a caller may supply a
            // localization key.
            this.newNameController.Label = !string.IsNullOrEmpty(label)
                ? loc._(label) : loc._(this.NEW_NAME);
        }
        private void NewNameController_ValueChanged(ViewController viewController)
        {
            ValidateName();
        }
        /// <summary>
        /// The null-conditional calls cover a plugin disposed before Initialize created the
        /// controllers.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            this.newNameController?.Dispose();
            this.saveController?.Dispose();
            this.cancelController?.Dispose();
        }
        private void CancelController_Click(object sender, EventArgs e)
        {
            this.Window.Close();
        }
        private void SaveController_Click(object sender, EventArgs e)
        {
            this.renamingItem.Name = this.newNameController.Text;

            // The window closes before the callback runs, so the callback sees the item with its
            // new name already assigned.
            this.Window.Close();
            callback?.Invoke(this.renamingItem);
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter saves only while Save is enabled, so the keyboard path follows the same
            // validation as the button; base handling still runs afterwards.
            if (ev.Key == NativeKey.Enter && this.saveController != null
                && this.saveController.Enabled)
            {
                this.SaveController_Click(this, EventArgs.Empty);
                ev.Handled = true;
            }
            base.OnKeyDown(ev);
        }
        private void ValidateName()
        {
            // IsNameAllowed fills this through ref; the message, empty or not, is then applied as
            // both error and tooltip whether or not the name is accepted.
            string validationMessage = string.Empty;
            if (this.renamingItem.IsNameAllowed(this.newNameController.Text, ref validationMessage))
            {
                this.saveController.Enabled = true;
            }
            else
            {
                this.saveController.Enabled = false;
            }
            this.newNameController.SetError(loc._(validationMessage));
            this.newNameController.Tooltip = loc._(validationMessage);
        }
    }
}
