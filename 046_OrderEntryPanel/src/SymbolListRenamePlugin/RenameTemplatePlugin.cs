/*
 * Shows a rename popup for an IRenamable name and an optional short name, with another mode that
 * replaces the name with one picked from a list. Populate takes the objects, callback and options
 * from the plugin parameters, fills the text boxes and the drop-down, and picks ShortMode when no
 * list is given. The saveAsNew and replace checkboxes are kept opposite by their handlers, which
 * set Type. ValidateName uses Type to check the typed names and to enable or disable Save. Save
 * writes the chosen name into the IRenamable objects, closes the window and passes them, with the
 * account and symbol flags, to the callback.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using static TradingPlatform.BusinessLayer.loc;

namespace SymbolListRenamePlugin
{
    public class RenameTemplatePlugin : Plugin
    {
        public static PluginInfo GetInfo() =>
            new PluginInfo { 
                Name = "RenameTemplatePlugin", 
                Title = "Rename", 
                WindowParameters =  new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    AllowsTransparency = true,
                    CachingBehavior = CachingBehavior.UnloadWhenInactive,
                    PluginType = PluginType.Inner,
                    ResizeMode = NativeResizeMode.NoResize,
                    WindowBehavior = NativeWindowBehavior.Popup,
                    HeaderVisible = true,
                    WindowDefaultPositionType= NativeWindowDefaultPositionType.TopLeftCorner
                } 
            };

        public override Size DefaultSize { get => new Size(255, 700); }
        public RenameTemplatePlugin() : base() { }

        /// <summary>
        /// The setter drives the page directly, so it needs Window.Browser to exist. A true value
        /// sends the Hide action with "false", and false sends it with "true", to the same four
        /// form items: the save-as-new row, the replace row, the list drop-down and the separator.
        /// </summary>
        public bool ShortMode
        {
            get => shortMode;
            set
            {
                shortMode = value;
                if (shortMode)
                {
                    Window.Browser.UpdateHtml(HTML_FORMITEM_SAVESANEW, HtmlAction.Hide, "false");
                    Window.Browser.UpdateHtml(HTML_FORMITEM_REPLACE, HtmlAction.Hide, "false");
                    Window.Browser.UpdateHtml(HTML_FORMITEM_ALLLISTS, HtmlAction.Hide, "false");
                    Window.Browser.UpdateHtml(HTML_FORMITEM_SEPARATOR, HtmlAction.Hide, "false");
                }
                else
                {
                    Window.Browser.UpdateHtml(HTML_FORMITEM_SAVESANEW, HtmlAction.Hide, "true");
                    Window.Browser.UpdateHtml(HTML_FORMITEM_REPLACE, HtmlAction.Hide, "true");
                    Window.Browser.UpdateHtml(HTML_FORMITEM_ALLLISTS, HtmlAction.Hide, "true");
                    Window.Browser.UpdateHtml(HTML_FORMITEM_SEPARATOR, HtmlAction.Hide, "true");
                }
            }
        }

        public override void Initialize()
        {
            base.Initialize();
            // The name boxes are built first because the saveAsNew dependency map below uses them
            // as keys. Both boxes call ValidateName on every change.
            newNameController = new TextBoxViewController(Window.Browser, "new-name", true);
            newNameController.Initialize();
            newNameController.Label = NEW_NAME;
            newNameController.ValueChanged += NameController_ValueChanged;

            newShortNameController = new TextBoxViewController(Window.Browser, "new-shortname", true);
            newShortNameController.Initialize();
            newShortNameController.Label = @"Short:"._();
            newShortNameController.ValueChanged += NameController_ValueChanged;

            saveController = new ButtonViewController(Window.Browser, "save");
            saveController.Initialize();
            saveController.Click += SaveController_Click;

            cancelController = new ButtonViewController(Window.Browser, "cancel");
            cancelController.Initialize();
            cancelController.Click += CancelController_Click;

            // Registers both name text boxes as dependents of this checkbox through
            // EnabilityDependencyDelegate. replaceController does the same for the list drop-down.
            saveAsNewController = new CheckBoxDependencyViewController(Window.Browser, "saveAsNew",
                new Dictionary<ViewController, ViewControllerDependencyDelegate>() {
                    { newNameController, CheckBoxDependencyViewController.EnabilityDependencyDelegate },
                    { newShortNameController, CheckBoxDependencyViewController.EnabilityDependencyDelegate },
                }) { FIX_BEHAIVOUR = true };
            saveAsNewController.Initialize();
            saveAsNewController.Populate();
            saveAsNewController.ValueChanged += SaveAsNewController_ValueChanged;

            listController = new DropDownViewController(Window.Browser, "all-lists");
            listController.Initialize();
            // Starts with no selection; Populate selects the first entry once a list is supplied.
            listController.SelectedItem = null;
            listController.Enabled = true;

            replaceController = new CheckBoxDependencyViewController(Window.Browser, "replace", new Dictionary<ViewController, ViewControllerDependencyDelegate> {
                    {listController, CheckBoxDependencyViewController.EnabilityDependencyDelegate }
                })
            { FIX_BEHAIVOUR = true };
            replaceController.Initialize();
            replaceController.Populate();
            replaceController.ValueChanged += ReplaceController_ValueChanged;

            saveAccountController = new CheckBoxViewController(Window.Browser, "saveAccount") { VisibilityElementId = "saveAccount"};
            saveAccountController.Initialize();
            saveAccountController.Populate();
            saveAccountController.ValueChanged += SaveAccountController_ValueChanged;

            saveSymbolController = new CheckBoxViewController(Window.Browser, "saveSymbol") { VisibilityElementId = "saveSymbol"};
            saveSymbolController.Initialize();
            saveSymbolController.Populate();
            saveSymbolController.ValueChanged += SaveSymbolController_ValueChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // A missing PARAMETER3 defaults to showing the short name, and a missing PARAMETER4
            // defaults to hiding the advanced options.
            withShortName = ((bool?)args?.GetParam("PARAMETER3")) ?? true;
            withAdvancedSettings = ((bool?)args?.GetParam("PARAMETER4")) ?? false; 
            templateName = (IRenamable)args?.GetParam("PARAMETER");
            templateShortName = (IRenamable)args?.GetParam("PARAMETER2");
            // Without a PARAMETER object nothing else is populated, so the title, callback, texts,
            // list and checkbox states keep their earlier values.
            if (templateName == null) {
                return;
            }
            CustomTitle = (string)args?.GetParam("TITLE");
            callback = (Action<IRenamable, bool, bool>)args?.GetParam("CALLBACK");
            string newName = (string)args?.GetParam("TEXT");
            // A non-empty TEXT replaces the label of the name box; otherwise NEW_NAME is used.
            newNameController.Label = !string.IsNullOrEmpty(newName) ? newName : NEW_NAME;
            ValidateName(); 
            newNameController.Text = templateName.Name;
            newShortNameController.Text = templateShortName?.Name;
            newShortNameController.Visible = withShortName;
            // When the short name is hidden, its label is cleared as well.
            newShortNameController.Label = withShortName ? newShortNameController.Label : string.Empty;
            newNameController.Focus();
            List<string> paramList = (List<string>)args?.GetParam("PARAMETERS_LIST");
            // A null or empty PARAMETERS_LIST switches on ShortMode. Otherwise each string becomes
            // a ComboItem whose text and value are the same, and ShortMode is turned off. For
            // example, ["A","B"] gives two items with "A" selected.
            if (paramList == null || paramList.Count == 0) {
                ShortMode = true;
            }
            else {
                List<ComboItem> items = new List<ComboItem>();
                foreach (var param in paramList) {
                    items.Add(new ComboItem(param, param));
                }
                listController.Items = items;
                if (items.Count > 0) {
                    listController.SelectedItem = items[0];
                }
                ShortMode = false;
            }
            // Each populate starts in save-as-new mode with both flags checked. The account and
            // symbol boxes are shown only with advanced settings.
            saveAsNewController.Checked = true;
            saveAccountController.Checked = true;
            saveSymbolController.Checked = true;
            saveAccountController.Visible = withAdvancedSettings;
            saveSymbolController.Visible = withAdvancedSettings;
        }

        #region EventHandlers

        private void NameController_ValueChanged(ViewController viewController)
        {
            ValidateName();
        }
        public override void Dispose()
        {
            newNameController?.Dispose();
            newShortNameController?.Dispose();
            saveController?.Dispose();
            cancelController?.Dispose();
            saveAsNewController?.Dispose();
            replaceController?.Dispose();
            listController?.Dispose();
            saveAccountController?.Dispose();
            saveSymbolController?.Dispose();
            base.Dispose();
        }
        private void CancelController_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        private void SaveController_Click(object sender, EventArgs e)
        {
            // Save-as-new copies the typed text into templateName. Replace sets it to the selected
            // list string and leaves it unchanged when nothing is selected.
            if (Type == SaveType.SaveAsNew)
            {
                templateName.Name = newNameController.Text;
                // Skipped when PARAMETER2 supplied no short-name object, as in ValidateName.
                if (withShortName && templateShortName != null)
                {
                    templateShortName.Name = newShortNameController.Text;
                }
            }
            else
            {
                if (listController.SelectedItem != null)
                    templateName.Name = (string)listController.SelectedItem.Value;
            }
            // The window closes before the callback runs, and the callback receives the same
            // templateName object that was just edited.
            Window.Close();
            callback?.Invoke(templateName, saveAccount, saveSymbol);
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter saves only while ValidateName has left Save enabled, so a rejected name cannot
            // be submitted from the keyboard either. The key is marked handled, and base handling
            // still runs.
            if (ev.Key == NativeKey.Enter && saveController != null && saveController.Enabled)
            {
                SaveController_Click(this, EventArgs.Empty);
                ev.Handled = true;
            }
            base.OnKeyDown(ev);
        }
        enum SaveType
        {
            SaveAsNew,
            Replace
        };
        /// <summary>
        /// Save is enabled exactly when no check fails. In save-as-new mode each name is checked by
        /// its own IsNameAllowed, and the error text returned through ref is shown as both the
        /// error and the tooltip. In replace mode both boxes are cleared and Save is enabled.
        /// </summary>
        private void ValidateName()
        {
            bool valErr = false;
            string error = string.Empty;
            if (Type == SaveType.SaveAsNew)
            {
                if (!templateName.IsNameAllowed(newNameController.Text, ref error))
                {
                    valErr = true;
                }
                    
                newNameController.SetError(error);
                newNameController.Tooltip = error;
                if (withShortName && templateShortName != null)
                {
                    // Reset before the second check, so the short-name box starts from an empty
                    // message rather than the main name's message.
                    error = string.Empty;
                    if (!templateShortName.IsNameAllowed(newShortNameController.Text, ref error))
                    {
                        valErr = true;
                    }
                    newShortNameController.SetError(error);
                    newShortNameController.Tooltip = error;
                }
            }
            else
            {
                newNameController.SetError(string.Empty);
                newNameController.Tooltip = string.Empty;
                newShortNameController.SetError(string.Empty);
                newShortNameController.Tooltip = string.Empty;
            }
            if (valErr)
            {
                saveController.Enabled = false;
            }
            else
                saveController.Enabled = true;
        }

        private void ReplaceController_ValueChanged(ViewController viewController)
        {
            // Example: checking replace while saveAsNew is checked sets Type to Replace, then
            // unchecks saveAsNew so the two stay opposite, and the revalidation enables Save.
            // Unchecking replace leaves Type alone here; since both boxes are then false,
            // saveAsNew gets checked.
            if (replaceController.Checked)
                Type = SaveType.Replace;
            if (replaceController.Checked == saveAsNewController.Checked)
                saveAsNewController.Checked = !replaceController.Checked;
            ValidateName();
        }

        private void SaveAsNewController_ValueChanged(ViewController viewController)
        {
            // Mirrors the replace handler: checking sets Type to SaveAsNew, and the equality test
            // flips replace to the opposite state. This handler does not call ValidateName itself.
            if (saveAsNewController.Checked)
                Type = SaveType.SaveAsNew;
            if (replaceController.Checked == saveAsNewController.Checked)
                replaceController.Checked = !saveAsNewController.Checked;
        }

        /// <summary>
        /// These flags go to the callback. Populate checks both boxes, and the fields follow the
        /// boxes only through these ValueChanged handlers.
        /// </summary>
        private void SaveAccountController_ValueChanged(ViewController viewController)
        {
            saveAccount = saveAccountController.Checked;
        }

        private void SaveSymbolController_ValueChanged(ViewController viewController)
        {
            saveSymbol = saveSymbolController.Checked;
        }
        #endregion

        #region Members
        TextBoxViewController newNameController;
        TextBoxViewController newShortNameController;
        ButtonViewController saveController;
        ButtonViewController cancelController;
        CheckBoxDependencyViewController saveAsNewController;
        CheckBoxDependencyViewController replaceController;
        CheckBoxViewController saveAccountController;
        CheckBoxViewController saveSymbolController;
        DropDownViewController listController;
        IRenamable templateName;
        IRenamable templateShortName;
        private Action<IRenamable, bool, bool> callback;
        /// <summary>
        /// Selects the branch taken by Save and ValidateName. It starts as SaveAsNew and is changed
        /// only by the two mode checkbox handlers.
        /// </summary>
        SaveType Type = SaveType.SaveAsNew;
        bool withShortName = true;
        bool saveAccount = false;
        bool saveSymbol = false;
        const string NEW_NAME = "New name";
        const string CLASS_ERROR = "error";
        const string HTML_FORMITEM_SAVESANEW = "formitem_saveAsNew";
        const string HTML_FORMITEM_REPLACE = "formitem_replace";
        const string HTML_FORMITEM_ALLLISTS = "formitem_all-lists";
        const string HTML_FORMITEM_SEPARATOR = "formitem_separator";
        bool shortMode = false;
        bool withAdvancedSettings = false;
        #endregion
    }
}
