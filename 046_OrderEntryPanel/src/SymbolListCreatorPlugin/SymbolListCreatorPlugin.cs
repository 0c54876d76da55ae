/*
 * Runs a dialog that stores the symbols passed in under PARAMETER, either as a new named list or
 * in place of an existing modifiable list. Initialize binds the name box, the list drop-down, the
 * save and cancel buttons and two check boxes, each box tied to enabling one input. Populate fills
 * the drop-down, picks the starting mode from the list count and proposes a free name. The check
 * box handlers keep the two boxes opposite and record the checked mode in saveType. The save
 * button and the Enter key read saveType to call AddSymbolList or ReplaceSymbolList.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SymbolListCreatorPlugin
{
    public sealed class SymbolListCreatorPlugin : Plugin
    {
        /// <summary>
        /// The chosen mode. The field starts as SaveAsNew, the first member.
        /// </summary>
        private enum SaveType
        {
            SaveAsNew,
            Replace
        }

        private const string NAME = "New list";
        /// <summary>
        /// Once Core holds this many lists, saving as new is disabled and replacing is preselected.
        /// </summary>
        private const int LIST_LIMIT = 400;

        private CheckBoxDependencyViewController saveAsNewController;
        private CheckBoxDependencyViewController replaceController;
        private TextBoxViewController newNameController;
        private DropDownViewController listController;
        private ButtonViewController saveController;
        private ButtonViewController cancelController;
        private List<Symbol> currentSymbols;
        private SaveType saveType;

        public override Size DefaultSize => new(267, 277);

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "SymbolListCreatorPlugin",
                Title = "Save current list",
                WindowParameters = new(NativeWindowParameters.Screen)
                {
                    AllowsTransparency = true,
                    CachingBehavior = CachingBehavior.KeepInMemory,
                    HeaderVisible = true,
                    PluginType = PluginType.Window,
                    ResizeMode = NativeResizeMode.NoMinimize,
                    WindowBehavior = NativeWindowBehavior.Dialog,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.GlobalCursorGravity,
                }
            };
        }

        public override void Initialize()
        {
            base.Initialize();

            newNameController = new TextBoxViewController(Window.Browser, "new-name", true);
            newNameController.Initialize();
            newNameController.Enabled = true;

            listController = new DropDownViewController(Window.Browser, "all-lists");
            listController.Initialize();
            listController.SelectedItem = null;
            listController.Enabled = true;

            saveController = new ButtonViewController(this.Window.Browser, "save");
            saveController.Initialize();
            saveController.Click += SaveController_Click;

            cancelController = new ButtonViewController(this.Window.Browser, "cancel");
            cancelController.Initialize();
            cancelController.Click += CancelController_Click;

            // The dictionary ties this check box to newNameController through
            // EnabilityDependencyDelegate, so the name box follows the box's state.
            // replaceController does the same for the drop-down.
            saveAsNewController = new CheckBoxDependencyViewController(Window.Browser, "saveAsNew", new Dictionary<ViewController, ViewControllerDependencyDelegate>() { { newNameController, CheckBoxDependencyViewController.EnabilityDependencyDelegate } })
            {
                FIX_BEHAIVOUR = true
            };
            saveAsNewController.Initialize();
            saveAsNewController.Populate();
            saveAsNewController.ValueChanged += SaveAsNewController_ValueChanged;

            replaceController = new CheckBoxDependencyViewController(Window.Browser, "replace", new Dictionary<ViewController, ViewControllerDependencyDelegate>() { { listController, CheckBoxDependencyViewController.EnabilityDependencyDelegate } })
            {
                FIX_BEHAIVOUR = true
            };
            replaceController.Initialize();
            replaceController.Populate();
            replaceController.ValueChanged += ReplaceController_ValueChanged;

            // The window is resized to fit its HTML content after each browser load, and again at
            // the end of Populate.
            Window.Browser.BrowserLoaded += _ => AutoSizeWindowToHTMLContent();
        }

        private void CancelController_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        /// <summary>
        /// The branch follows saveType, which only the check box handlers set; the Enter key
        /// path in OnKeyDown goes through here as well.
        /// </summary>
        private void SaveController_Click(object sender, EventArgs e)
        {
            if (saveType == SaveType.SaveAsNew)
                OnSaveClick();
            else
                OnReplaceClick();
        }

        public override void Dispose()
        {
            base.Dispose();

            listController?.Dispose();
            newNameController?.Dispose();
            saveController?.Dispose();
            cancelController?.Dispose();
            saveAsNewController?.Dispose();
            replaceController?.Dispose();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // If PARAMETER is missing or not a List<Symbol>, currentSymbols is null, and that null
            // is passed to Core unchanged on save.
            currentSymbols = args?.GetParam("PARAMETER") as List<Symbol>;
            var list = new List<ComboItem>();
            // Only lists with AllowToModify are offered as replace targets, and the first of them
            // is preselected.
            foreach (var l in Core.Instance.SymbolList.Where(l => l.AllowToModify))
                list.Add(new ComboItem(l.Name, l));

            listController.Items = list;

            if (list.Count > 0)
                listController.SelectedItem = list[0];
            // For example, with 10 lists the save-as-new box starts checked. With 400 it is
            // disabled and the replace box is checked instead.
            if (Core.Instance.SymbolList.Length < LIST_LIMIT)
            {
                saveAsNewController.Enabled = true;
                saveAsNewController.Checked = true;
            }
            else
            {
                saveAsNewController.Enabled = false;
                replaceController.Checked = true;
            }

            // The proposed name comes from GetNextValidName, and the box takes focus so the user
            // can edit it.
            newNameController.Text = GetNextValidName();
            newNameController.Focus();
            AutoSizeWindowToHTMLContent();
        }

        /// <summary>
        /// Enter saves the same way as the save button, following the check box that is set.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (ev.Key == NativeKey.Enter)
            {
                SaveController_Click(this, EventArgs.Empty);
                ev.Handled = true;
            }
            // The base handler still runs after Enter has been marked handled.
            base.OnKeyDown(ev);
        }

        private void OnSaveClick()
        {
            try
            {
                // An ArgumentException is shown in a message box. The window closes right after,
                // whether or not an exception occurred.
                Core.Instance.AddSymbolList(newNameController.Text, currentSymbols);
            }
            catch (ArgumentException ex)
            {
                ShowMessageBox(ex.Message);
            }

            Window.Close();
        }

        private void OnReplaceClick()
        {
            try
            {
                // The target is the SymbolList stored as the value of the selected drop-down item,
                // and it is replaced by its name.
                Core.Instance.ReplaceSymbolList(((listController.SelectedItem.Value) as SymbolList).Name, currentSymbols);
            }
            catch (ArgumentException ex)
            {
                ShowMessageBox(ex.Message);
            }
            Window.Close();
        }

        private void ShowMessageBox(string message)
        {
            // Closing the message box also closes the window.
            Application.Instance.Notifications.ShowMessageBox(
                    new MessageBoxParameters
                    {
                        Message = message,
                        Buttons = MessageBoxButton.OK,
                        Callback = result => Window.Close(),
                    }, null);
        }

        private string GetNextValidName()
        {
            // Tries NAME followed by 1, 2, 3 and so on. With "New list1" and "New list2" taken, it
            // returns "New list3".
            var currentNames = Core.Instance.SymbolList.Select(x => x.Name).ToList();
            var counter = 1;
            while (true)
            {
                if (!currentNames.Contains(NAME + counter.ToString()))
                    break;
                counter++;
            }
            return NAME + counter.ToString();
        }

        private void ReplaceController_ValueChanged(ViewController viewController)
        {
            // saveType changes only when a box becomes checked; unchecking a box leaves it as it
            // was.
            if (replaceController.Checked)
                saveType = SaveType.Replace;
            // If both boxes now agree, the other box is flipped. Checking replace while
            // save-as-new is checked unchecks save-as-new, and unchecking replace while
            // save-as-new is unchecked checks it.
            if (replaceController.Checked == saveAsNewController.Checked)
                saveAsNewController.Checked = !replaceController.Checked;
        }

        private void SaveAsNewController_ValueChanged(ViewController viewController)
        {
            if (saveAsNewController.Checked)
                saveType = SaveType.SaveAsNew;
            // The same rule as the replace handler, with the two boxes' roles swapped.
            if (replaceController.Checked == saveAsNewController.Checked)
                replaceController.Checked = !saveAsNewController.Checked;
        }
    }
}
