/*
 * Shows the platform's synthetic symbols as a list of collapsible item controllers inside a
 * browser-hosted window, and keeps that list in step with the core's synthetic collection.
 * Initialize wires the buttons and subscribes to the core's added, removed and updated events,
 * Populate then rebuilds the list from Core.Instance.Synthetics, and Dispose undoes both. Two
 * dictionaries keyed by synthetic Id are shared by all handlers: one maps ids to the live item
 * controllers, the other remembers each item's collapsed flag so it can be restored on rebuild.
 * Item controllers raise remove, rename, collapse, duplicate and export events that this class
 * handles, and UpdatePanelState toggles between the list and the empty-state block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using SyntheticsScreenPlugin.ViewControllers;

namespace SyntheticsScreenPlugin
{
    public class SyntheticsScreenPlugin : Plugin
    {
        private const string ID_CONTENT_WRAPPER = "ContentWrapper";
        private const string ID_CREATE_BUTTON = "create";
        private const string DEFAULT_SYNTHETIC_NAME = "New synthetic"; //shouldnt localize

        private const string ID_NOW_FOUND_BLOCK = "noFoundBlock";
        private const string ID_CREATE_FROM_NO_FOUND_BLOCK = "CreateFromNoFoundBlock";

        /// <summary>
        /// Live item controllers by synthetic Id; its emptiness decides whether the empty-state
        /// block or the create button is shown, and GenerateNameForSynthetic searches it for taken
        /// names.
        /// </summary>
        private Dictionary<string, SyntheticSymbolItemViewController> synteticsListControllers;
        /// <summary>
        /// Collapsed flag per synthetic Id. ClearSynteticsControllers leaves it intact, so a
        /// Repopulate restores each item's previous collapsed state; only RemoveController drops an
        /// entry.
        /// </summary>
        private Dictionary<string, bool> SyntheticsCollapsedState;

        private ButtonViewController createButton;
        private ButtonViewController exportSyntheticsLegsButton;
        private ButtonViewController createFromNofoundBlock;

        public static PluginInfo GetInfo()
        {
            // CustomProperties flags the panel as allowing manual creation, and
            // CachingBehavior.Hide applies to the window when it is closed.
            return new PluginInfo
            {
                Name = nameof(SyntheticsScreenPlugin),
                Title = loc.key(key: "Synthetic symbol"), //localized message key
                ShortName = "Syn",
                SortIndex = 50,
                Group = PluginGroup.Symbols,
                HelpURL = "https://help.tradingplatform.example/portfolio-panels/synthetic-symbols",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    ResizeMode = NativeResizeMode.NoBorder,
                    CachingBehavior = CachingBehavior.Hide,
                    HeaderVisible = true,
                },
                CustomProperties = new Dictionary<string, object>() { { "ALLOW_MANUAL_CREATION", true } }
            };
        }

        public override System.Drawing.Size DefaultSize => new System.Drawing.Size(922, 436);

        public override void Initialize()
        {
            base.Initialize();

            this.synteticsListControllers = new Dictionary<string, SyntheticSymbolItemViewController>();
            this.SyntheticsCollapsedState = new Dictionary<string, bool>();

            this.createButton = new ButtonViewController(this.Window.Browser, ID_CREATE_BUTTON);
            this.createButton.Initialize();
            this.createButton.Click += this.CreateButton_Click;

            this.exportSyntheticsLegsButton = new ButtonViewController(this.Window.Browser, "exportSyntheticsLegs");
            this.exportSyntheticsLegsButton.Initialize();
            this.exportSyntheticsLegsButton.Click += this.ExportSyntheticsButton_Click;

            // Both the header create button and the empty-state button run CreateButton_Click, so
            // creation behaves the same from either place.
            this.createFromNofoundBlock = new ButtonViewController(this.Window.Browser, ID_CREATE_FROM_NO_FOUND_BLOCK);
            this.createFromNofoundBlock.Initialize();
            this.createFromNofoundBlock.Click += this.CreateButton_Click;

            // Core events are subscribed last, after the controller dictionaries exist, because
            // the handlers read them immediately.
            Core.Instance.SyntheticAdded += this.Instance_SyntheticAdded;
            Core.Instance.SyntheticRemoved += this.Instance_SyntheticRemoved;
            Core.Instance.SyntheticUpdated += this.Instance_SyntheticUpdated;
        }

        public override void Dispose()
        {
            // Core events are detached before the controllers are torn down, so a late add, remove
            // or update cannot touch a controller that is being disposed.
            Core.Instance.SyntheticAdded -= this.Instance_SyntheticAdded;
            Core.Instance.SyntheticRemoved -= this.Instance_SyntheticRemoved;
            Core.Instance.SyntheticUpdated -= this.Instance_SyntheticUpdated;

            ClearSynteticsControllers();

            base.Dispose();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Removes the "true" class from the "panel" element before the list is rebuilt.
            this.Window.Browser.UpdateHtml("panel", HtmlAction.RemoveClass, "true");

            Repopulate(Core.Instance.Synthetics);

            this.createButton.Populate();
            this.createFromNofoundBlock.Populate();

            // Runs after the buttons are populated so their visibility matches whether any
            // synthetic exists.
            UpdatePanelState();
        }

        public override ConnectionDependency GetConnectionStateDependency()
        {
            // The panel depends on any connection that at least one synthetic depends on: the ids
            // are gathered from every synthetic and duplicates removed, so two synthetics on the
            // same connection contribute that id once.
            return new ConnectionDependency()
            {
                Behavior = ConnectionDependencyBehavior.AnyConnection,

                DependentConnectionsIds = Core.Instance.Synthetics
                .SelectMany(s => s.GetConnectionStateDependency().DependentConnectionsIds).Distinct()
                .ToArray()
            };
        }

        public override void Localize()
        {
            base.Localize();

            foreach (var controller in this.synteticsListControllers)
            {
                controller.Value.Localize();
            }

            this.Window.Browser.UpdateHtml("onFoundMainText", HtmlAction.SetInnerHtml, loc._(text: "No synthetic symbols yet")); //localized message text
            this.Window.Browser.UpdateHtml("onFoundAdditionalText", HtmlAction.SetInnerHtml, loc._(text: "Create one and it will instantly appear in your symbol lookups")); //localized message text

            this.createButton.Tooltip = loc._(text: "Create new synthetic symbol"); //localized message text

            this.createButton.Text = loc._(text: "Create new");
            this.createFromNofoundBlock.Text = loc._(text: "Create synthetic");

            base.UpdateTitle();
        }

        /// <summary>
        /// Called when the core reports a removal: the item's markup is removed and the id is
        /// dropped from the controller map, which is harmless when the id was never listed; the
        /// collapsed-state entry is kept.
        /// </summary>
        private void Instance_SyntheticRemoved(Synthetic obj)
        {
            if (this.synteticsListControllers.TryGetValue(obj.Id, out var itemController))
            {
                itemController.Remove();
            }

            this.synteticsListControllers.Remove(obj.Id);

            UpdatePanelState();
        }

        /// <summary>
        /// The Id check keeps a synthetic that already has a controller from being listed twice
        /// when the core reports it as added.
        /// </summary>
        private void Instance_SyntheticAdded(Synthetic obj)
        {
            if (!this.synteticsListControllers.ContainsKey(obj.Id))
            {
                CreateSyntheticController(obj);
                UpdatePanelState();
            }
        }

        /// <summary>
        /// Only an already listed synthetic is refreshed; updates for unknown ids are ignored.
        /// </summary>
        private void Instance_SyntheticUpdated(Synthetic obj)
        {
            if (this.synteticsListControllers.TryGetValue(obj.Id, out var itemController))
            {
                itemController.Update();
            }
        }

        /// <summary>
        /// Builds a synthetic with the next free default name and creates its item controller
        /// through Window.Invoke.
        /// </summary>
        private void CreateButton_Click(object sender, EventArgs e)
        {
            var synthetic = new Synthetic(GenerateNameForSynthetic(DEFAULT_SYNTHETIC_NAME));

            this.Window.Invoke(() => { CreateSyntheticController(synthetic); });
        }

        /// <summary>
        /// With needConfiramtion false the item is removed at once and the panel state refreshed;
        /// otherwise a Yes/No box is shown and the removal runs only from its callback when the
        /// user answers Yes.
        /// </summary>
        private void Controller_OnRemove(bool needConfiramtion, SyntheticSymbolItemViewController obj)
        {
            if (!needConfiramtion)
            {
                RemoveController(obj);
                UpdatePanelState();
                return;
            }

            var messageBoxParameters = new MessageBoxParameters()
            {
                Message = string.Format(loc._(text: "Are you sure want to delete {0}?"), obj.Synthetic.Name), //localized message text with placeholder
                Buttons = MessageBoxButton.YesNo,
                Callback = (result) =>
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        RemoveController(obj);
                    }
                }
            };

            Application.Instance.Notifications.ShowMessageBox(messageBoxParameters, this.ID);
        }

        /// <summary>
        /// Discards current controllers and empties the wrapper markup before recreating one
        /// controller per synthetic, so no stale items stay on screen.
        /// </summary>
        private void Repopulate(List<Synthetic> Synthetics)
        {
            this.ClearSynteticsControllers();

            this.Window.Browser.UpdateHtml(ID_CONTENT_WRAPPER, HtmlAction.SetInnerHtml, string.Empty);

            foreach (var synt in Synthetics)
            {
                this.CreateSyntheticController(synt);
            }

            // A list with exactly one synthetic always shows it expanded, whatever its remembered
            // state.
            if (this.synteticsListControllers.Count == 1)
            {
                this.synteticsListControllers.First().Value.IsCollapsed = false;
            }
        }

        /// <summary>
        /// Creates the item inside the content wrapper, subscribes this panel to all of its events,
        /// restores a remembered collapsed flag, and records the controller only if no controller
        /// is held for that Id yet.
        /// </summary>
        private SyntheticSymbolItemViewController CreateSyntheticController(Synthetic synthetic)
        {
            var controller = new SyntheticSymbolItemViewController(this.Window.Browser, synthetic, ID_CONTENT_WRAPPER);
            controller.Initialize();
            controller.Populate();

            controller.OnRemove += this.Controller_OnRemove;
            controller.NameChanged += this.Controller_NameChanged;
            controller.CollapsedStateChanged += this.Controller_CollapsedStateChanged;
            controller.OnExportLegsClick += this.Controller_OnExportLegsClick;
            controller.OnDuplicateClick += this.Controller_OnDuplicateClick;

            if (this.SyntheticsCollapsedState.TryGetValue(controller.Synthetic.Id, out var collapseState))
            {
                controller.IsCollapsed = collapseState;
            }

            if (!this.synteticsListControllers.ContainsKey(synthetic.Id))
            {
                this.synteticsListControllers.Add(synthetic.Id, controller);
                // Seeds the collapse map with the controller's current flag, which is either the
                // restored value or the controller's own default.
                this.SyntheticsCollapsedState[synthetic.Id] = controller.IsCollapsed;
            }

            UpdatePanelState();

            return controller;
        }

        /// <summary>
        /// Only ids already in the collapse map are updated, so a collapse event from an item that
        /// was never recorded or has been removed adds nothing.
        /// </summary>
        private void Controller_CollapsedStateChanged(SyntheticSymbolItemViewController obj)
        {
            if (this.SyntheticsCollapsedState.ContainsKey(obj.Synthetic.Id))
            {
                this.SyntheticsCollapsedState[obj.Synthetic.Id] = obj.IsCollapsed;
            }
        }

        /// <summary>
        /// Compares the sender's Text with every other item. For example, with items named A and B,
        /// renaming B to A sets the error on B only and returns; renaming it to C finds no clash
        /// and clears the error on every item, B included.
        /// </summary>
        private void Controller_NameChanged(string obj, SyntheticSymbolItemViewController sender)
        {
            foreach (var pair in this.synteticsListControllers)
            {
                if (pair.Value != sender && pair.Value.Text == sender.Text)
                {
                    sender.ExternalErrorMessage = loc._(text: "Name must be uniuque"); //localized message text
                    sender.UpdateControllerState();

                    return;
                }
            }

            foreach (var pair in this.synteticsListControllers)
            {
                pair.Value.ExternalErrorMessage = string.Empty;
                pair.Value.UpdateControllerState();
            }
        }

        /// <summary>
        /// Offers eight panels to open for this single synthetic; each item passes it under the
        /// "SYMBOL" parameter.
        /// </summary>
        private void Controller_OnExportLegsClick(SyntheticSymbolItemViewController sender)
        {
            this.ShowContextMenu(new NativeContextMenu()
            {
                Items = new List<NativeMenuItem>
                {
                    CreatePanelContextMenu("SingleOrderEntryPanel", loc._("Order entry"), sender.Synthetic),
                    CreatePanelContextMenu("ChartPanel", loc._("Chart"), sender.Synthetic),
                    CreatePanelContextMenu("LadderViewPanel", loc._("DOM trader"), sender.Synthetic),
                    CreatePanelContextMenu("MarketDepthPanel", loc._("Market depth"), sender.Synthetic),
                    CreatePanelContextMenu("TimeAndSalesPanel", loc._("Time & Sales"), sender.Synthetic),
                    CreatePanelContextMenu("DomSurfacePanel", loc._("DOM surface"), sender.Synthetic),
                    CreatePanelContextMenu("TPOChartPanel", loc._("TPO chart"), sender.Synthetic),
                    CreatePanelContextMenu("SymbolDetailsPanel", loc._("Symbol Info"), sender.Synthetic),
                }
            });
        }

        private void ExportSyntheticsButton_Click(object sender, EventArgs e)
        {
            // With no synthetics listed the button does nothing, so the menu never opens empty.
            if (this.synteticsListControllers.Count == 0)
            {
                return;
            }

            // Collects every listed synthetic, in the dictionary's enumeration order, so the
            // list-type panels receive all of them at once.
            var synthetics = this.synteticsListControllers.Values
                .Select(c => c.Synthetic)
                .ToArray();

            this.ShowContextMenu(new NativeContextMenu()
            {
                Items = new List<NativeMenuItem>
                {
                    CreatePanelContextMenu("WatchlistPanel", loc._("Watchlist"), synthetics),
                    CreatePanelContextMenu("QuoteBoardPanel", loc._("Quote board"), synthetics),
                    CreatePanelContextMenu("MarketHeatMapPanel", loc._("Market heat map"), synthetics),
                }
            });
        }

        /// <summary>
        /// The copy gets a fresh default name rather than the source's name, and the source's group
        /// name is carried over only when it has a group.
        /// </summary>
        private void Controller_OnDuplicateClick(SyntheticSymbolItemViewController obj)
        {
            Synthetic clone = new Synthetic(GenerateNameForSynthetic(DEFAULT_SYNTHETIC_NAME), obj.Synthetic);
            if (obj.Synthetic.Group != null)
            {
                clone.RenameGroup(obj.Synthetic.Group.GroupName);
            }

            this.Window.Invoke(() => { CreateSyntheticController(clone); });
        }

        /// <summary>
        /// The whole array is sent under the "PARAMETER" key when the menu item is chosen; the
        /// Synthetic array passed by the export button fits this Symbol array parameter.
        /// </summary>
        private NativeMenuItem CreatePanelContextMenu(string pluginName, string itemName, Symbol[] symbols)
        {
            return new NativeMenuItem()
            {
                Text = itemName,
                Action = (i) => Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = pluginName,
                    Parameters = new PluginParameters().Add("PARAMETER", symbols)
                })
            };
        }

        /// <summary>
        /// A single symbol is sent under the "SYMBOL" key, unlike the array overload.
        /// </summary>
        private NativeMenuItem CreatePanelContextMenu(string pluginName, string itemName, Symbol symbol)
        {
            return new NativeMenuItem()
            {
                Text = itemName,
                Action = (i) => Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = pluginName,
                    Parameters = new PluginParameters().Add("SYMBOL", symbol)
                })
            };
        }

        /// <summary>
        /// Appends counter values from 1 upward until no listed synthetic has that exact name. For
        /// example, with "New synthetic1" and "New synthetic2" listed it returns "New synthetic3";
        /// if only "New synthetic2" exists it returns "New synthetic1".
        /// </summary>
        private string GenerateNameForSynthetic(string defaultName = DEFAULT_SYNTHETIC_NAME)
        {
            var counter = 1;
            // FirstOrDefault yields a default pair whose Value is null when no name matches, which
            // ends the loop.
            while (this.synteticsListControllers.FirstOrDefault(x => x.Value.Synthetic.Name == defaultName + counter.ToString()).Value != null)
            {
                counter++;
            }
            return defaultName + counter.ToString();
        }

        /// <summary>
        /// An empty list adds the "true" class to the empty-state block and hides the header create
        /// button; any item reverses both.
        /// </summary>
        private void UpdatePanelState()
        {
            if (!this.synteticsListControllers.Any())
            {
                this.Window.Browser.UpdateHtml(ID_NOW_FOUND_BLOCK, HtmlAction.AddClass, "true");
                this.createButton.Visible = false;
                return;
            }

            this.Window.Browser.UpdateHtml(ID_NOW_FOUND_BLOCK, HtmlAction.RemoveClass, "true");
            this.createButton.Visible = true;
        }

        /// <summary>
        /// Full removal: both maps lose the id, the panel's handlers are detached, the item markup
        /// is removed, and finally the synthetic is removed from the core.
        /// </summary>
        private void RemoveController(SyntheticSymbolItemViewController controller)
        {
            this.synteticsListControllers.Remove(controller.Synthetic.Id);
            this.SyntheticsCollapsedState.Remove(controller.Synthetic.Id);

            UnsubscribeController(controller);
            controller.Remove();

            Core.Instance.RemoveSynthetic(controller.Synthetic);
        }

        /// <summary>
        /// Tears down only the UI side: the core's synthetics and the collapse map are left as they
        /// are, which lets Repopulate rebuild from the core.
        /// </summary>
        private void ClearSynteticsControllers()
        {
            foreach (var controller in this.synteticsListControllers.Values)
            {
                UnsubscribeController(controller);

                controller.Dispose();
            }

            this.synteticsListControllers.Clear();
        }

        /// <summary>
        /// Mirrors the five subscriptions made in CreateSyntheticController, so the panel holds no
        /// handlers on a controller it has dropped.
        /// </summary>
        private void UnsubscribeController(SyntheticSymbolItemViewController controller)
        {
            controller.OnRemove -= this.Controller_OnRemove;
            controller.NameChanged -= this.Controller_NameChanged;
            controller.CollapsedStateChanged -= this.Controller_CollapsedStateChanged;

            controller.OnExportLegsClick -= this.Controller_OnExportLegsClick;
            controller.OnDuplicateClick -= this.Controller_OnDuplicateClick;
        }
    }
}
