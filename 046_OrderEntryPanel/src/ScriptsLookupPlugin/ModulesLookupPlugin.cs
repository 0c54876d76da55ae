/*
 * Base class for lookup windows that show a tree of items of type T, with a search box, expand-all
 * and collapse-all buttons, and an item-count footer. Initialize builds the tree and buttons, and
 * Localize uses those buttons, so Initialize has to run first. Populate stores the caller's
 * callback, cancels any pending search, fills the tree at once with no filter, and clears the
 * search box. Each search keystroke replaces a shared cancellation source and repopulates after a
 * 500 ms pause on the window's thread. Enter or a double-click passes the selected node's Tag to
 * the callback and closes the window.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

#nullable enable

namespace ScriptsLookupPlugin
{
    public abstract class ModulesLookupPlugin<T> : Plugin
    {
        /// <summary>
        /// Height reserved under the tree for the footer that shows the item count.
        /// </summary>
        private const int FOOTER_HEIGHT = 29;
        /// <summary>
        /// Element id of the search input. It is used both for the input event and for the value,
        /// focus and placeholder updates.
        /// </summary>
        private const string SEARCH_INPUT_TEXT = "indicator_search";
        /// <summary>
        /// Assigned in Initialize. Subclasses clear and refill it in PopulateScripts.
        /// </summary>
        protected Tree tree = null!;
        /// <summary>
        /// Receives the chosen item. When it is null, a selection only closes the window.
        /// </summary>
        private Action<T>? callback;

        private ButtonViewController treeCollapseAllButton = null!;
        private ButtonViewController treeExpandAllButton = null!;

        /// <summary>
        /// Shared by Populate and the search handler. Replacing it cancels any delayed repopulation
        /// that is still waiting.
        /// </summary>
        private CancellationTokenSource? populateScriptsCts;

        /// <summary>
        /// An empty filterReq means no filtering, as Populate passes it. Implementations should
        /// stop early once the token is cancelled.
        /// </summary>
        protected abstract void PopulateScripts(string filterReq, CancellationToken token);

        /// <summary>
        /// Plugin default size.
        /// </summary>
        public override Size DefaultSize => new Size(330, 475);

        /// <summary>
        /// Initialize plugin. Create instance of controls. Add native objects to window.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            tree = new Tree(Window)
            {
                SelectionType = TreeSelectionMode.One,
            };
            tree.NodeDoubleClick += TreeOnNodeDoubleClick; 

            // Passing "value" makes the handler receive the input's current text as its args.
            Window.Browser.AddEventHandler(SEARCH_INPUT_TEXT, "oninput", OnStrategySearch, true, "value");

            treeCollapseAllButton = new ButtonViewController(Window.Browser, "collapse_all");
            treeCollapseAllButton.Initialize();
            treeCollapseAllButton.Click += OnCollapseAllClick;

            treeExpandAllButton = new ButtonViewController(Window.Browser, "expand_all");
            treeExpandAllButton.Initialize();
            treeExpandAllButton.Click += OnExpandAllClick;
        }

        /// <summary>
        /// Free all resources.
        /// </summary>
        public override void Dispose()
        {
            // The null checks allow Dispose to run even when Initialize never did.
            if (tree != null)
            {
                tree.NodeDoubleClick -= TreeOnNodeDoubleClick;
                tree.Dispose();
            }

            Window.Browser.RemoveEventHandler(SEARCH_INPUT_TEXT, "oninput", OnStrategySearch);

            if (treeCollapseAllButton != null)
            {
                treeCollapseAllButton.Click -= OnCollapseAllClick;
                treeCollapseAllButton.Dispose();
            }

            if (treeExpandAllButton != null)
            {
                treeExpandAllButton.Click -= OnExpandAllClick;
                treeExpandAllButton.Dispose();
            }
            
            base.Dispose();
        }

        /// <summary>
        /// Handle keyboard events.
        /// </summary>
        /// <param name="ev">Key event.</param>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (tree is null)
            {
                return;
            }
            
            // The Down arrow pressed in the search box moves focus into the tree. If nothing is
            // selected yet, the first node is selected instead of forwarding the key, so the first
            // press lands on the top item.
            if (ev.Key == NativeKey.Down && Window.Browser.FocusedNative)
            {
                if (tree.Nodes.Count > 0)
                {
                    if (tree.SelectedNodes == null || tree.SelectedNodes.Count == 0)
                    {
                        tree.SelectedNode = tree.Nodes[0];
                    }
                    else
                    {
                        tree.ProcessKeyDown(ev);
                    }

                    tree.RedrawBuffer();
                }

                tree.Focus();

                ev.Handled = true;
            }
            else if (ev.Key == NativeKey.Enter)
            {
                ApplySelection();

                ev.Handled = true;
            }
            else if (ev.Key == NativeKey.Esc)
            {
                Window.Close();

                ev.Handled = true;
            }
            else
            {
                // Keys not handled above go to the tree. base.OnKeyDown still runs for every key,
                // including handled ones.
                tree.ProcessKeyDown(ev);
            }

            base.OnKeyDown(ev);
        }

        public override void Populate(PluginParameters? args = null)
        {
            base.Populate(args);

            // Replaced on every Populate, so a call without CALLBACK clears the previous callback.
            callback = args?.GetParam("CALLBACK") as Action<T>;

            // Cancels a search still waiting from the last session, so that it cannot overwrite
            // the fresh, unfiltered list.
            if (populateScriptsCts != null)
            {
                populateScriptsCts.Cancel(); 
                populateScriptsCts.Dispose();
            }

            populateScriptsCts = new CancellationTokenSource();
            var token = populateScriptsCts.Token;

            // Runs on the calling thread with an empty filter, before the search box is reset to
            // match.
            PopulateScripts(string.Empty, token);

            Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.UpdateValue, string.Empty);
            Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.Focus, null);
        }

        public override void Localize()
        {
            base.Localize();

            Window.Browser.UpdateHtml("notFoundText", HtmlAction.SetText, loc._("No matching items"));
            Window.Browser.UpdateHtml(SEARCH_INPUT_TEXT, HtmlAction.SetPlaceholder, loc._("Search"));
            treeCollapseAllButton.Tooltip = loc._("Collapse all");
            treeExpandAllButton.Tooltip = loc._("Expand all");
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (tree != null)
            {
                // The tree sits 30 units below the header area and leaves FOOTER_HEIGHT free at
                // the bottom.
                tree.Layout.Margin = NonClientMargin.Add(0, 30, 0, FOOTER_HEIGHT);
            }
        }

        protected void UpdateItemsCount(int itemsCount)
        {
            Window.Browser.UpdateHtml("items_count", HtmlAction.SetText, string.Format(loc._("{0} items"), itemsCount.ToString()));
        }

        private void OnCollapseAllClick(object? sender, EventArgs e)
        {
            tree?.CollapseAll();
        }

        private void OnExpandAllClick(object? sender, EventArgs e)
        {
            tree?.ExpandAll();
        }

        private void TreeOnNodeDoubleClick(object? sender, TreeNodeMouseEventArgs ev)
        {
            ApplySelection();
        }

        protected virtual void ApplySelection()
        {
            // Returns without closing when nothing is selected or the selected node's Tag is not a
            // T, such as a group header.
            if (tree.SelectedNode?.Tag is not T node)
            {
                return;
            }

            callback?.Invoke(node);

            Window.Close();
        }

        private void OnStrategySearch(string elementId, object args)
        {
            // Events whose value is not a string are ignored.
            if (args is not string filterReq)
            {
                return;
            }

            // Each keystroke cancels the last one's wait. Typing "m" and then "a" within 500 ms
            // cancels the "m" search, so only "ma" repopulates the tree.
            if (populateScriptsCts != null)
            {
                populateScriptsCts.Cancel(); 
                populateScriptsCts.Dispose();
            }

            populateScriptsCts = new CancellationTokenSource();
            var token = populateScriptsCts.Token;

            TaskFactory tf = new TaskFactory();
            tf.StartNew(() =>
            {
                // Cancellation makes Wait throw OperationCanceledException, which ends the task as
                // cancelled before it reaches the window.
                Task.Delay(500, token).Wait(token);

                if (token.IsCancellationRequested)
                {
                    return;
                }

                // The delay runs on a thread-pool thread; the tree is repopulated through the
                // window's dispatcher (input events arrive on the browser's event thread, which
                // has no synchronization context).
                Window?.Invoke(() =>
                {
                    // Checked again on the window thread, because a newer keystroke may cancel the
                    // token after the call is queued.
                    if (!token.IsCancellationRequested)
                    {
                        PopulateScripts(filterReq, token);
                    }
                });

            }, token);
        }
    }
}
