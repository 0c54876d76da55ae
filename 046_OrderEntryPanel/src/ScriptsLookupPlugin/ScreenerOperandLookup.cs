/*
 * Lookup window for expression operands supplied by the caller, grouped in the tree by each
 * operand's Group. Populate reads the operand list and an optional filter delegate from the
 * parameters before calling the base Populate, which then runs PopulateScripts with an empty
 * search. PopulateScripts rebuilds the whole tree each time: it filters, sorts by Title, puts
 * matches into group nodes, adds the groups that have items, and updates the count. Leaf nodes
 * carry their operand as Tag, which the base ApplySelection passes to the callback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;

#nullable enable

namespace ScriptsLookupPlugin
{
    public sealed class ScreenerOperandLookup : ModulesLookupPlugin<IExpressionOperand>
    {
        private PluginDataObjectFilterHandler? customDataObjectFilter;
        private IEnumerable<IExpressionOperand>? availableOperands;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "ScreenerOperandLookupScreenPlugin",
                Title = loc.key("Operands"),
                TemplateName = "layout.html",
                FolderName = "ScriptsLookupPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    AllowsTransparency = false,
                    WindowBehavior = NativeWindowBehavior.CustomClosing,
                    CachingBehavior = CachingBehavior.Cached,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    ShowInTaskbar = false,
                    HeaderVisible = false,
                },
            };
        }

        public override void Populate(PluginParameters? args = null)
        {
            // A missing PARAMETER, or one of the wrong type, becomes null. GetFilteredOperands
            // treats null as an empty list, which gives an empty tree and a count of 0.
            availableOperands = args?.GetParam("PARAMETER") as IEnumerable<IExpressionOperand>;
            customDataObjectFilter = args?.GetParam("PluginDataObjectFilterHandler") as PluginDataObjectFilterHandler;

            base.Populate(args);
        }

        public override void Localize()
        {
            base.Localize();

            Window.Browser.UpdateHtml("window_title", HtmlAction.SetText, loc._("Operands"));
        }

        protected override void PopulateScripts(string filterReq, CancellationToken token)
        {
            var visibleItems = 0;

            // Drawing is suspended while nodes are cleared and added, then redrawn once near the
            // end.
            tree.SuspendDrawing = true;
            tree.Nodes.Clear();

            var operands = GetFilteredOperands().ToList();
            // The sort happens before grouping, so the children of each group, and of "Unknown",
            // are added in title order.
            operands.Sort((l, r) => l.Title.CompareTo(r.Title));

            // Operands with a null or empty Group go under this node. It is added ahead of the
            // named groups.
            var rootOtherNode = new TreeNode("Unknown");
            var dynamicGroups = new Dictionary<string, TreeNode>();

            if (token.IsCancellationRequested)
            {
                return;
            }

            foreach (var operand in operands)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                // An empty filter shows everything. Otherwise the title must contain the filter
                // text in any case, so "vol" matches "Volume.Avg".
                if (string.IsNullOrEmpty(filterReq) || operand.Title.Contains(filterReq, StringComparison.InvariantCultureIgnoreCase))
                {
                    var rootNode = rootOtherNode;

                    if (!string.IsNullOrEmpty(operand.Group))
                    {
                        if (!dynamicGroups.ContainsKey(operand.Group))
                        {
                            dynamicGroups[operand.Group] = new TreeNode(operand.Group);
                        }

                        rootNode = dynamicGroups[operand.Group];
                    }

                    AddOperands(rootNode, operand);

                    // Counts the matched operands, not the group nodes.
                    visibleItems++;
                }
            }

            if (rootOtherNode.Nodes.Count > 0)
            {
                tree.Nodes.Add(rootOtherNode);
            }

            foreach (var entry in dynamicGroups.Values)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                if (entry.Nodes.Count > 0)
                {
                    tree.Nodes.Add(entry);
                }
            }

            tree.RedrawBuffer();
            tree.SuspendDrawing = false;

            // The tree is hidden when nothing matched, and the footer then reads 0 items.
            tree.Visible = visibleItems > 0;
            UpdateItemsCount(visibleItems);
        }

        private IExpressionOperand[] GetFilteredOperands()
        {
            var source = availableOperands ?? Enumerable.Empty<IExpressionOperand>();

            return customDataObjectFilter != null
                ? source.Where(customDataObjectFilter.Invoke).ToArray()
                : source.ToArray();
        }

        private static void AddOperands(TreeNode parentNode, IExpressionOperand operand)
        {
            var operandName = operand.Title;
            // Removes a "Group." prefix from the label. With Group "Price" and Title
            // "Price.Close", the node shows "Close". When Group is null, the prefix checked is
            // ".", so ".x" is shown as "x".
            if (operandName.StartsWith(operand.Group + "."))
            {
                operandName = operandName[((operand.Group?.Length ?? 0) + 1)..];
            }

            var operandNode = new TreeNode(operandName) { Tag = operand };
            // A description is drawn beside the node only when the operand has a non-empty one.
            if (!string.IsNullOrEmpty(operand.Description))
            {
                operandNode.DrawSymbolsDescription = true;
                operandNode.SymbolDescription = operand.Description;
            }

            parentNode.Nodes.Add(operandNode);
        }
    }
}
