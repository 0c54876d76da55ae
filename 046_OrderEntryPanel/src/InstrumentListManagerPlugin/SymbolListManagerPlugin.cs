/*
 * Shows a dialog listing every saved symbol list, where the user can pick, rename or delete a
 * list, or save the symbols passed in as a new list. Populate stores the parameters, builds one
 * InstrumentListViewController per list in Core.Instance.SymbolList, and recreates the new-list
 * button. In those parameters, PARAMETER holds the current symbols and CALLBACK receives the
 * chosen list. Clear detaches and disposes the row controllers and empties the HTML container; it
 * runs before each rebuild and on Dispose. Renaming, delete confirmation and list saving are
 * handed to other plugins, opened through application commands.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace InstrumentListManagerPlugin
{
    public class SymbolListManagerPlugin : Plugin
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "SymbolListManagerPlugin",
                WindowParameters = new(NativeWindowParameters.Screen)
                {
                    PluginType = PluginType.Window,
                    WindowBehavior = NativeWindowBehavior.Dialog,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.WindowContentSize,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.GlobalCursorCenter,
                    HeaderVisible = false,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoMinimize,
                    CachingBehavior = CachingBehavior.KeepInMemory,
                }
            };
        }

        /// <summary>
        /// Row controllers created by RepopulateControllers. Clear detaches them and empties the
        /// list.
        /// </summary>
        private IList<InstrumentListViewController> listControllers;
        private ButtonViewController newListController;
        /// <summary>
        /// The last non-null arguments given to Populate. The click handlers and the delete
        /// callback read them later.
        /// </summary>
        private PluginParameters parameters;
        /// <summary>
        /// Default name used when the first list is saved while no lists exist.
        /// </summary>
        private const string NAME = "New list1";

        public override Size DefaultSize => new(220, 415);

        public override void Initialize()
        {
            base.Initialize();

            listControllers = new List<InstrumentListViewController>();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // A null argument leaves the earlier parameters and controllers in place.
            if (args == null)
                return;
            parameters = args;

            // The old button is disposed before a new one is bound to the same element, so its
            // Click subscription is dropped instead of doubled.
            if (newListController != null)
            {
                newListController.Dispose();
                newListController = null;
            }

            RepopulateControllers();

            newListController = new ButtonViewController(Window.Browser, "new-list");
            newListController.Initialize();
            newListController.Click += OnSaveCurrentListClick;
            var symbols = parameters.GetParam("PARAMETER") as List<Symbol>;
            // Saving is enabled only when PARAMETER is a List<Symbol> with at least one entry. A
            // missing or differently typed value disables it.
            newListController.Enabled = symbols != null && symbols.Count > 0;
        }

        public override void Localize()
        {
            base.Localize();

            if (listControllers != null)
            {
                foreach (var x in listControllers)
                    x.Localize();
            }
        }

        private void RepopulateControllers()
        {
            Clear();

            var lists = Core.Instance.SymbolList;
            foreach (var list in lists)
            {
                var controller = new InstrumentListViewController(Window.Browser, "list-element", list);
                controller.Initialize();
                controller.OnSelectSymbolList += Controller_OnSelectSymbolList;
                controller.OnDeleteList += Controller_OnDeleteList;
                controller.OnRenameList += Controller_OnRenameList;

                listControllers.Add(controller);
            }

            // The "separ" element gets the "none" style when there are no lists and has it removed
            // otherwise.
            if (lists.Length == 0)
                Window.Browser.UpdateHtml("separ", HtmlAction.SetStyle, "none");
            else
                Window.Browser.UpdateHtml("separ", HtmlAction.RemoveStyle, "none");
        }

        private void Controller_OnRenameList(SymbolList obj)
        {
            Application.Instance.SendCommand(
                    new ApplicationCommandOpenPlugin()
                    {
                        Name = "RenamePlugin",
                        Parameters = new PluginParameters("PARAMETER", obj)
                        .Add("TITLE", loc._("Rename list"))
                        .Add("TEXT", loc._("List name")),
                    });
        }

        private void Controller_OnSelectSymbolList(SymbolList obj)
        {
            // The selected list goes to CALLBACK when an Action<SymbolList> was supplied. The
            // window closes either way.
            var callback = parameters.GetParam("CALLBACK") as Action<SymbolList>;
            if (callback != null)
                callback.Invoke(obj);
            Window.Close();
        }

        private void Controller_OnDeleteList(object sender, SymbolList obj)
        {
            // The popup is placed relative to the sender's bounds; for example, a location of
            // (100, 200) becomes (95, 160).
            var pos = (sender as ViewController).Bounds.Location;
            pos.Y -= 40;
            pos.X -= 5;

            Application.Instance.SendCommand(
                new ApplicationCommandOpenPlugin()
                {
                    Name = "ConfirmationPopupPlugin",
                    Parameters = new PluginParameters()
                    .Add("POSITION", pos)
                    .Add("TEXT", loc._("Are you sure you want to delete this list?"))
                    .Add("CALLBACK", new Action(() =>
                    {
                        // This runs when the user confirms. It removes the list by name, rebuilds
                        // the rows, and sends null to CALLBACK once no list is left.
                        try
                        {
                            Core.Instance.RemoveSymbolList(obj.Name);
                            RepopulateControllers();
                            if (Core.Instance.SymbolList.Length == 0)
                            {
                                var callback = parameters.GetParam("CALLBACK") as Action<SymbolList>;
                                if (callback != null)
                                    callback.Invoke(null);
                            }
                        }
                        catch (Exception e)
                        {
                            // Failures in the removal or the rebuild are logged, not rethrown.
                            Core.Instance.Loggers.Log(e);
                        }

                        // This check sits outside the try, so the dialog closes once the
                        // collection is empty even if a step above threw.
                        if (Core.Instance.SymbolList.Length == 0)
                            Window.Close();
                    })),
                });
        }

        public override void Dispose()
        {
            // Clear uses Window.Browser, so it runs before base.Dispose.
            Clear();

            newListController?.Dispose();
            newListController = null;

            base.Dispose();
        }

        private void Clear()
        {
            Window.Browser.UpdateHtml("symbol_list", HtmlAction.Clear, string.Empty);

            if (listControllers == null)
                return;

            foreach (var x in listControllers)
            {
                // Handlers are detached before Dispose, so a disposed row no longer calls into
                // this plugin.
                x.OnSelectSymbolList -= Controller_OnSelectSymbolList;
                x.OnDeleteList -= Controller_OnDeleteList;
                x.OnRenameList -= Controller_OnRenameList;
                x.Dispose();
            }

            listControllers.Clear();
        }

        private void OnSaveCurrentListClick(object sender, EventArgs args)
        {
            // When lists exist, the creator dialog lets the user choose between a new list and
            // replacing an old one. When none exist, the symbols go straight to naming through
            // SaveList. The manager closes in both cases.
            if (Core.Instance.SymbolList.Length != 0)
                Application.Instance.SendCommand(
                        new ApplicationCommandOpenPlugin()
                        {
                            Name = "SymbolListCreatorPlugin",
                            Parameters = new PluginParameters("PARAMETER", parameters.GetParam("PARAMETER") as List<Symbol>)
                        });
            else
                SaveList();

            Window.Close();
        }

        private void SaveList()
        {
            // The list is only built here from NAME and the current symbols and handed to
            // RenamePlugin; nothing in this method adds it to Core.
            var list = new SymbolList(NAME, parameters?.GetParam("PARAMETER") as List<Symbol>);
            Application.Instance.SendCommand(
                    new ApplicationCommandOpenPlugin()
                    {
                        Name = "RenamePlugin",
                        Parameters = new PluginParameters("PARAMETER", list)
                        .Add("TITLE", loc._("Save current list"))
                        .Add("TEXT", loc._("List name"))
                    });
        }
    }
}
