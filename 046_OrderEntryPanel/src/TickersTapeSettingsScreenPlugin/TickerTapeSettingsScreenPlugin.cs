/*
 * Runs a settings window for editing an ordered list of up to 50 symbols and picking a change type
 * from a drop-down, then returns the result to the caller. Populate resets the list and reads the
 * symbols, the change types, the current choice and a result callback from the plugin parameters.
 * Symbols enter the list from those parameters or from a lookup window opened by the add button.
 * Each row controller is kept in a dictionary keyed by symbol Id. Apply sends the rows, sorted by
 * Index, and the chosen change type to the callback; Apply and Cancel both clear the list and
 * close the window.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TickersTapeSettingsScreenPlugin
{
    public class TickerTapeSettingsScreenPlugin : Plugin
    {
        public static new PluginInfo GetInfo() => new()
        {
            Name = "TickerTapeSettingsScreenPlugin",
            Title = loc.key("Items customizer"),
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                AllowsTransparency = false,
                CachingBehavior = CachingBehavior.CacheWhenClosed,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.FromConfigPanel,
                ShowInTaskbar = true,
                HeaderVisible = true,
            }
        };

        public override Size DefaultSize => new(328, 475);

        /// <summary>
        /// Upper bound on rows. AddSymbols stops adding at this count, and UpdateButtonsState
        /// disables the add button once the count is reached.
        /// </summary>
        private const int MAX_SYMBOLS_LIMIT = 50;

        /// <summary>
        /// Row controllers keyed by symbol Id, so a symbol that is already present is skipped
        /// instead of being shown twice.
        /// </summary>
        private Dictionary<string, TickerTapeListItemViewController> controllers;

        private ButtonViewController addSymbolsController;
        private DropDownViewController modsController;

        private ButtonViewController applyButtonController;
        private ButtonViewController cancelButtonController;

        /// <summary>
        /// Receives the ordered symbols and the selected change-type value on Apply. ClearListItems
        /// resets it to null, so it stays null unless the latest Populate supplied a CALLBACK.
        /// </summary>
        private Action<IEnumerable<Symbol>, string> callback;

        public override void Initialize()
        {
            base.Initialize();

            this.addSymbolsController = new ButtonViewController(this.Window.Browser, "addSymbols");
            this.addSymbolsController.Initialize();
            this.addSymbolsController.Click += this.AddSymbolsController_Click;
            this.addSymbolsController.Populate();

            this.applyButtonController = new ButtonViewController(this.Window.Browser, "apply");
            this.applyButtonController.Initialize();
            this.applyButtonController.Click += this.ApplyButtonController_Click;
            this.applyButtonController.Populate();

            this.cancelButtonController = new ButtonViewController(this.Window.Browser, "cancel");
            this.cancelButtonController.Initialize();
            this.cancelButtonController.Click += this.CancelButtonController_Click;
            this.cancelButtonController.Populate();

            this.modsController = new DropDownViewController(this.Window.Browser, "modsSelector");
            this.modsController.Initialize();

            this.controllers = new();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Rows and the callback from an earlier Populate are dropped first, so each opening of
            // the cached window starts only from the parameters it is given.
            this.ClearListItems();

            var symbols = args?.GetParam("Symbols") as IEnumerable<Symbol>;

            if (symbols != null)
            {
                this.AddSymbols(symbols);
            }

            var items = args?.GetParam("AvailableSymbolItemChangeTypes") as IEnumerable<string>;

            if (items != null)
            {
                this.modsController.Items = items.Select(m => new ComboItem(loc._(m), m)).ToList();
            }

            var selected = args?.GetParam("SelectedSymbolItemChangeType") as string;

            if (selected != null)
            {
                // Looks for the ComboItem whose value equals the given string; with no match,
                // FirstOrDefault returns null and the selection is set to null.
                this.modsController.SelectedItem = this.modsController.Items.FirstOrDefault(m => m.Value.Equals(selected));
            }

            var cb = args?.GetParam("CALLBACK") as Action<IEnumerable<Symbol>, string>;

            if (cb != null)
            {
                this.callback = cb;
            }
        }

        private void AddSymbols(IEnumerable<Symbol> symbols)
        {
            foreach (var symbol in symbols)
            {
                // Duplicates are checked before the limit, and reaching the limit ends the loop.
                // For example, with 48 rows and five new symbols, two are added and the other
                // three are dropped.
                if (this.controllers.ContainsKey(symbol.Id))
                {
                    continue;
                }

                if (this.controllers.Count >= MAX_SYMBOLS_LIMIT)
                {
                    break;
                }

                this.controllers[symbol.Id] = this.CreateListItemController(symbol);
            }

            // Runs even when nothing was added, so the add button state always matches the current
            // row count.
            this.UpdateButtonsState();
        }

        private void ClearListItems()
        {
            this.callback = null;

            // Each controller is unsubscribed and disposed before the dictionary is emptied and
            // the itemsScope container is cleared in the page.
            foreach (var kvp in this.controllers.Values)
            {
                this.RemoveController(kvp);
            }

            this.controllers.Clear();

            this.Window.Browser.UpdateHtml("itemsScope", HtmlAction.Clear, string.Empty);
        }

        private void AddSymbolsController_Click(object sender, System.EventArgs e)
        {
            var command = new ApplicationCommandOpenPlugin()
            {
                Name = "SymbolsLookupPlugin",
                Parameters = new PluginParameters()
                    .Add("CALLBACK", new Action<IList<Symbol>>(
                        symbols =>
                        {
                            // The lookup may return null or an empty list. Only a non-empty
                            // selection is merged, and it goes through the same duplicate and
                            // limit checks.
                            if (symbols != null && symbols.Count > 0)
                            {
                                this.AddSymbols(symbols);
                            }
                        }))
                    .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.FromConfigDialog)
                    .Add("SelectionMode", SelectionMode.Multiple)
            };

            Application.Instance.SendCommand(command);
        }

        private void ApplyButtonController_Click(object sender, System.EventArgs e)
        {
            var symbols = this.GetSortedSymbols();

            if (symbols != null)
            {
                // The change type is passed as the selected item's value converted to a string, or
                // as null when nothing is selected.
                this.callback?.Invoke(symbols, this.modsController.SelectedItem?.Value?.ToString());
            }

            // The list is cleared and the window closed only after the callback has received the
            // sorted symbols.
            this.Window.Invoke(() =>
            {
                this.ClearListItems();
                this.Window.Close(PluginClosingContext.UserInitiated);
            });
        }

        private void CancelButtonController_Click(object sender, System.EventArgs e)
        {
            this.Window.Invoke(() =>
            {
                this.ClearListItems();
                this.Window.Close(PluginClosingContext.UserInitiated);
            });
        }

        private void Controller_OnRemoveClick(TickerTapeListItemViewController controller)
        {
            this.RemoveController(controller);
            // Removing the entry by the row's symbol Id frees the key, so the same symbol can be
            // added again. The add button is re-enabled once the count drops below the limit.
            this.controllers.Remove(controller.Symbol.Id);
            this.UpdateButtonsState();
        }

        private TickerTapeListItemViewController CreateListItemController(Symbol symbol)
        {
            var controller = new TickerTapeListItemViewController(this.Window.Browser, symbol, "elementItem", "itemsScope");
            controller.Initialize();
            controller.OnRemoveClick += this.Controller_OnRemoveClick;
            controller.Populate();
            return controller;
        }

        private void RemoveController(TickerTapeListItemViewController controller)
        {
            if (controller != null)
            {
                controller.OnRemoveClick -= this.Controller_OnRemoveClick;
                controller.Dispose();
            }
        }

        private IEnumerable<Symbol> GetSortedSymbols()
        {
            // Rows whose Index is null are left out of the result. The sorted list is a separate
            // copy, so clearing the dictionary afterwards does not change it.
            var controllers = this.controllers.Values.Where(c => c.Index != null).ToList();

            if (controllers.Count > 0)
            {
                // Sorts ascending by Index: rows with Index 2, 0 and 1 come out in the order 0, 1,
                // 2.
                controllers.Sort((left, right) => left.Index.Value.CompareTo(right.Index.Value));
                return controllers.Select(e => e.Symbol);
            }
            else
            {
                return new List<Symbol>();
            }
        }

        private void UpdateButtonsState()
        {
            this.addSymbolsController.Enabled = this.controllers.Count < MAX_SYMBOLS_LIMIT;
        }
    }
}
