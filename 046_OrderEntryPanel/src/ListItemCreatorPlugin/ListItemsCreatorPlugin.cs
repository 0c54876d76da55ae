/*
 * Dialog that saves the current list either under a new name or over an existing list; the saving
 * itself is done by callbacks the caller passes in. Initialize builds controllers for the name
 * box, the list dropdown, two mutually exclusive checkboxes and the save and cancel buttons.
 * Populate then reads the callbacks, the available and excluded names, a limit, a default name and
 * an optional title. The checkboxes set Type, which decides whether Save and Enter use the
 * save-as-new or the replace callback. ValidateName checks the name and enables Save.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ListItemCreatorPlugin
{
    public class ListItemsCreatorPlugin : Plugin
    {
        /// <summary>
        /// A SaveType field defaults to SaveAsNew, its first member.
        /// </summary>
        private enum SaveType { SaveAsNew, Replace };

        #region IPlugin API

        CheckBoxDependencyViewController saveAsNewController;
        CheckBoxDependencyViewController replaceController;
        TextBoxViewController newNameController;
        DropDownViewController listController;
        ButtonViewController saveController;
        ButtonViewController cancelController;

        /// <summary>
        /// These callbacks come from the OnSaveClick and OnReplaceClick parameters, and each
        /// receives the chosen list name. When one is null, the click only closes the window.
        /// </summary>
        private Action<string> OnSaveButtonHandler;
        private Action<string> OnReplaceButtonHandler;
        /// <summary>
        /// Names of existing lists. They fill the dropdown, count against the limit, seed the
        /// default name and are rejected as new names.
        /// </summary>
        private IEnumerable<string> availableLists;
        /// <summary>
        /// Starts as SaveAsNew and changes only when one of the checkboxes becomes checked.
        /// </summary>
        private SaveType Type;
        /// <summary>
        /// Created in Populate with the excluded names; ValidateName relies on it.
        /// </summary>
        private Renamable renameble;
        #endregion

        public override Size DefaultSize
        {
            get { return new Size(267, 277); }
        }

        public static new PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(ListItemsCreatorPlugin),
                Title = "Save current list",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.OnClose,
                    PluginType = PluginType.Dialog,
                    WindowBehavior = NativeWindowBehavior.FloatingTool,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.Fixed,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterOwnerWindow,
                },
            };
        }

        //Constants
        private int defaultListLimit = 1000;

        #region Methods

        public override void Initialize()
        {
            base.Initialize();

            // Lets Populate replace the window title with the TITLE parameter.
            this.AllowCustomTitle = true;

            newNameController = new TextBoxViewController(this.Window.Browser, "new-name", true);
            newNameController.Initialize();
            newNameController.Enabled = true;
            newNameController.ValueChanged += NewNameController_ValueChanged;

            listController = new DropDownViewController(this.Window.Browser, "all-lists");
            listController.Initialize();
            // No item is selected until Populate fills the items.
            listController.SelectedItem = null;
            listController.Enabled = true;

            saveController = new ButtonViewController(this.Window.Browser, "save");
            saveController.Initialize();
            saveController.Click += SaveController_Click;

            cancelController = new ButtonViewController(this.Window.Browser, "cancel");
            cancelController.Initialize();
            cancelController.Click += CancelController_Click;

            // Checking saveAsNew drives the enabled state of the name box through the dependency
            // delegate. The replace checkbox below does the same for the list dropdown.
            saveAsNewController = new CheckBoxDependencyViewController(this.Window.Browser, "saveAsNew", new Dictionary<ViewController, ViewControllerDependencyDelegate>()
            {
                {newNameController, CheckBoxDependencyViewController.EnabilityDependencyDelegate },
            })
            {
                FIX_BEHAIVOUR = true,
            };
            saveAsNewController.Initialize();
            saveAsNewController.Populate();
            saveAsNewController.ValueChanged += SaveAsNewController_ValueChanged;

            replaceController = new CheckBoxDependencyViewController(this.Window.Browser, "replace", new Dictionary<ViewController, ViewControllerDependencyDelegate>()
            {
                {listController, CheckBoxDependencyViewController.EnabilityDependencyDelegate }
            })
            {
                FIX_BEHAIVOUR = true, 
            };
            replaceController.Initialize();
            replaceController.Populate();
            replaceController.ValueChanged += ReplaceController_ValueChanged;

            // Resizes the window to its HTML once the page has loaded. Populate resizes it again
            // after filling the content.
            this.Window.Browser.BrowserLoaded += (NativeWebBrowserEventArgs e) => this.AutoSizeWindowToHTMLContent();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.OnSaveButtonHandler = args?.GetParam("OnSaveClick") as Action<string>;
            this.OnReplaceButtonHandler = args?.GetParam("OnReplaceClick") as Action<string>;
            // Missing list parameters become empty lists, so the later LINQ calls have something
            // to enumerate.
            this.availableLists = args?.GetParam("availableLists") as IEnumerable<string> ?? new List<string>();
            var excludeLists = args?.GetParam("excludeLists") as IEnumerable<string> ?? new List<string>();
            // The limit falls back to 1000, and the name falls back to "New name", when these
            // parameters are absent.
            var limit = (int)(args?.GetParam("maxListLimit") ?? this.defaultListLimit);
            var defaultName = (string)(args?.GetParam("defaultName") ?? "New name");

            // Items are sorted by name, with the name used for both constructor arguments. The
            // first item is selected so that Replace has a target.
            List<ComboItem> availableListItems = availableLists.OrderBy(l => l).Select(l => new ComboItem(l, l)).ToList();
            listController.Items = availableListItems;
            if (availableListItems.Any())
            {
                listController.SelectedItem = availableListItems[0];
            }

            // Example: with limit 3 and 2 lists, save as new is enabled and checked. With 3 lists
            // it is disabled and replace is checked instead.
            if (availableLists.Count() < limit)
            {
                saveAsNewController.Enabled = true;
                saveAsNewController.Checked = true;
            }
            else
            {
                saveAsNewController.Enabled = false;
                replaceController.Checked = true;
            }

            var title = args?.GetParam("TITLE") as string;
            if (title != null)
            {
                this.CustomTitle = title;
                this.UpdateTitle();
            }

            // The default name always gets a number suffix, as GetNextValidName shows.
            var nameBase = GetNextValidName(availableLists, defaultName);
            // The excluded names go to Renamable, whose IsNameAllowed check runs in ValidateName.
            this.renameble = new Renamable()
            {
                ExcludeNames = excludeLists.ToList(),
                Name = nameBase,
            };
            this.newNameController.Text = nameBase;
            // Focus and resize come last, after the box already holds the generated name.
            this.newNameController.Focus();
            this.AutoSizeWindowToHTMLContent();
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter saves as new only when save as new is selected and the name passes
            // validation.
            if (ev.Key == NativeKey.Enter && this.Type == SaveType.SaveAsNew && this.ValidateName())
            {
                this.OnSaveClick();
                ev.Handled = true;
            }
            // Base handling still runs after a handled Enter.
            base.OnKeyDown(ev);
        }

        public override void Dispose()
        {
            listController?.Dispose();
            newNameController?.Dispose();
            saveController?.Dispose();
            cancelController?.Dispose();
            saveAsNewController?.Dispose();
            replaceController?.Dispose();
            base.Dispose();
        }
        #endregion

        #region Member handlers
        private void CancelController_Click(object sender, EventArgs e)
        {
            this.Window.Close();
        }

        private void SaveController_Click(object sender, EventArgs e)
        {
            // Type decides the action here, not the current checkbox states.
            if (Type == SaveType.SaveAsNew)
            {
                OnSaveClick();
            }
            else
            {
                OnReplaceClick();
            }
        }

        private void ReplaceController_ValueChanged(ViewController viewController)
        {
            if (replaceController.Checked)
            {
                this.Type = SaveType.Replace;
            }

            // Keeps the checkboxes exclusive: if both are checked or both unchecked, saveAsNew is
            // set to the opposite of replace.
            if (replaceController.Checked == saveAsNewController.Checked)
            {
                saveAsNewController.Checked = !replaceController.Checked;
            }

            // Replace needs no name, so Save is enabled even if the name box holds an invalid
            // name.
            if (replaceController.Checked)
            {
                saveController.Enabled = true;
            }
        }

        private void SaveAsNewController_ValueChanged(ViewController viewController)
        {
            if (saveAsNewController.Checked)
            {
                this.Type = SaveType.SaveAsNew;
            }

            // Same exclusivity rule as in ReplaceController_ValueChanged, seen from the other
            // checkbox.
            if (replaceController.Checked == saveAsNewController.Checked)
            {
                replaceController.Checked = !saveAsNewController.Checked;
            }

            // Re-validates, because when saving as new the enabled state of Save depends on the
            // name.
            this.ValidateName();
        }

        private void NewNameController_ValueChanged(ViewController viewController)
        {
            this.ValidateName();
        }

        private void OnReplaceClick()
        {
            // Nothing to replace when no list is selected, e.g. when there were no available lists.
            if (listController.SelectedItem == null)
            {
                return;
            }

            try
            {
                // The selected item's Value is the list name. After a caught ArgumentException the
                // window still closes; any other exception leaves before Close is reached.
                this.OnReplaceButtonHandler?.Invoke(listController.SelectedItem.Value.ToString());
            }
            catch (ArgumentException ex)
            {
                Core.Instance.Loggers.Log(ex, "ListItemCreatorPlugin: OnReplaceClick");
            }
            this.Window.Close();
        }

        private void OnSaveClick()
        {
            try
            {
                // Passes the raw text of the name box, with the same exception handling as
                // OnReplaceClick.
                this.OnSaveButtonHandler?.Invoke(newNameController.Text);
            }
            catch (ArgumentException ex)
            {
                Core.Instance.Loggers.Log(ex, "ListItemCreatorPlugin: OnSaveClick");
            }
            this.Window.Close();
        }

        /// <summary>
        /// Appends the lowest number, counting from 1, that gives an unused name. With "New name"
        /// and lists "New name1" and "New name2" it returns "New name3"; with no matches it returns
        /// "New name1".
        /// </summary>
        private string GetNextValidName(IEnumerable<string> availableItems, string defaultName)
        {
            List<string> availableList = availableItems.ToList();
            var defaultNameInt = 1;
            while (availableList.Contains(defaultName + defaultNameInt))
            {
                defaultNameInt++;
            }

            return defaultName + defaultNameInt;
        }

        private bool ValidateName()
        {
            string msg = string.Empty;
            // IsNameAllowed may write a message into msg. An empty msg means the name passed that
            // check.
            renameble.IsNameAllowed(newNameController.Text, ref msg);

            // A name equal to an existing list replaces any earlier message with the duplicate
            // message.
            if (availableLists.Contains(newNameController.Text))
            {
                msg = loc._("This name already exist");
            }

            // Save is enabled only when no message was produced, and the same message goes to the
            // error display and the tooltip.
            saveController.Enabled = string.IsNullOrEmpty(msg);
            newNameController.SetError(loc._(msg));
            newNameController.Tooltip = loc._(msg);

            // Returns true when valid, which OnKeyDown requires before saving on Enter.
            return string.IsNullOrEmpty(msg);
        }
        #endregion
    }
}
