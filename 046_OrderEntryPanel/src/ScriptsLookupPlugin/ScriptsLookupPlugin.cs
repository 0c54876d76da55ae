/*
 * Builds a searchable tree of scripts for a lookup window. PopulateScripts clears the tree, nests
 * each shown script under its folder path inside a New or Custom group, and adds Favorites and
 * Recent sections built from two static key lists. Statics in a generic class exist once per
 * closed type, so all plugin instances with the same TScript share these lists. Applying a
 * selection pushes the chosen script to the front of the recent list. A right click opens a
 * context menu whose items edit the lists and patch the matching section in place without a
 * rebuild.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.GDI.Tree;
using System.Threading;

namespace ScriptsLookupPlugin;

public abstract class ScriptsLookupPlugin<TScript> : ModulesLookupPlugin<TScript> where TScript : ScriptInfo
{
    /// <summary>
    /// Tag values that mark the Favorites and Recent section roots; FindByTagValue and the
    /// right-click handler find the sections by these strings.
    /// </summary>
    private const string FAVORITES = "Favorites";
    private const string RECENT = "Recent";
    /// <summary>
    /// Cap on the recent list: each selection inserts a key at the front and then trims the list
    /// back to this length.
    /// </summary>
    private const int MAXIMUM_COUNT_RECENT_SCRIPTS = 10;

    /// <summary>
    /// Ordered most recent first. Keys may name scripts that are not in Source, and the section
    /// builders skip those keys.
    /// </summary>
    protected static List<ScriptKey> RecentScriptKeys = new();
    protected static List<ScriptKey> FavoriteScriptKeys = new();
    protected abstract IEnumerable<TScript> Source { get; }
    protected abstract string RecentNodeName { get; }
    protected abstract string FavoriteNodeName { get; }

    public override void Initialize()
    {
        base.Initialize();
        tree.NodeAfterTextClicked += TreeOnNodeAfterTextClicked;
    }

    protected override void PopulateScripts(string filterReq, CancellationToken token)
    {
        int itemsCount = 0;

        tree.SuspendDrawing = true;
        tree.Nodes.Clear();

        var createNewNode = new TreeNode(ScriptCreationType.New.GetDescription());
        var customNode = new TreeNode(ScriptCreationType.Custom.GetDescription());

        // Counts scripts per last folder name, or per script name when there are no folders, so
        // the second pass can tell whether a folder that repeats a script's name is shared.
        Dictionary<string, int> lastFolderNameToCount = new();
        IEnumerable<TScript> scripts = Source;
        if (token.IsCancellationRequested)
            return;

        // Materialised once because the two passes and both section builders each walk this
        // collection.
        scripts = scripts.Where(i => !loc.IsHidden(i.Name)).ToArray();
        foreach (var script in scripts)
        {
            if (token.IsCancellationRequested)
                return;

            string lastFolder = script.Key.FoldersHierarchy.LastOrDefault() ?? script.Name;
            if (lastFolderNameToCount.TryGetValue(lastFolder, out int value))
                lastFolderNameToCount[lastFolder] = value + 1;
            else
                lastFolderNameToCount[lastFolder] = 1;
        }

        foreach (var script in scripts)
        {
            if (token.IsCancellationRequested)
                return;

            // This filter applies only to the folder tree; the favorites and recent sections apply
            // their own lower-case substring check.
            if (!string.IsNullOrEmpty(filterReq) && !IsValidScript(script, filterReq))
                continue;

            // Scripts under a top-level Hidden folder stay out of the folder tree but remain in
            // scripts, so they can still appear under favorites or recent.
            if (script.Key.FoldersHierarchy.FirstOrDefault() == "Hidden")
                continue;
            // The last folder is dropped only when it equals the script name and no other script
            // shares it. For example, a lone script MA in Trend/MA goes to Trend > MA rather than
            // Trend > MA > MA, but when two scripts have MA as their last folder the MA folder is
            // kept.
            bool skipFolder = true;
            string lastFolder = script.Key.FoldersHierarchy.LastOrDefault();
            if (lastFolder != script.Name || (!string.IsNullOrEmpty(lastFolder) && lastFolderNameToCount.TryGetValue(lastFolder, out int value) && value > 1))
                skipFolder = false;
            AddScript(script.ScriptCreationType == ScriptCreationType.Custom ? customNode : createNewNode, script, skipFolder);
            itemsCount++;
        }

        // When only one group has entries, its children go straight to the root; otherwise both
        // group nodes are added, even when both are empty.
        if (createNewNode.Nodes.Any() && !customNode.Nodes.Any())
            tree.Nodes.AddRange(createNewNode.Nodes);
        else if (!createNewNode.Nodes.Any() && customNode.Nodes.Any())
            tree.Nodes.AddRange(customNode.Nodes);
        else
        {
            tree.Nodes.Add(customNode);
            tree.Nodes.Add(createNewNode);
        }

        tree.Nodes.Add(CreateFavoriteNode(filterReq, scripts));
        tree.Nodes.Add(CreateRecentNode(filterReq, scripts));

        tree.RedrawBuffer();
        tree.SuspendDrawing = false;
        // The tree is hidden when no script passed the filter, even if favorites or recent hold
        // entries.
        tree.Visible = itemsCount > 0;
        UpdateItemsCount(itemsCount);

        tree.Nodes.Sort();
        createNewNode.Nodes.Sort();
    }

    protected override void ApplySelection()
    {
        // Runs before the base selection and reads the tree's currently selected node.
        UpdateRecentScripts();
        base.ApplySelection();
    }

    private TreeNode CreateFavoriteNode(string filterReq, IEnumerable<TScript> scripts)
    {
        // Visibility follows the key list, not the number of children added, so a section whose
        // keys are all filtered out still shows as an empty header. SortIndex -20 against the
        // recent node's -10 orders the two sections relative to each other.
        var node = new TreeNode(FavoriteNodeName)
        {
            Tag = FAVORITES,
            Visible = FavoriteScriptKeys.Any(),
            SortIndex = -20
        };

        foreach (var favoriteScriptKey in FavoriteScriptKeys)
        {
            // Linear lookup per key in the already filtered script list; keys with no matching
            // script are skipped but stay in the list.
            var script = scripts.FirstOrDefault(i => i.Key.Equals(favoriteScriptKey));
            if (script is null)
                continue;
            if (!string.IsNullOrEmpty(filterReq) && !script.Name.ToLower().Contains(filterReq.ToLower()))
                continue;

            node.Nodes.Add(new TreeNode(script.Name) {Tag = script});
        }

        return node;
    }

    private TreeNode CreateRecentNode(string filterReq, IEnumerable<TScript> scripts)
    {
        var node = new TreeNode(RecentNodeName)
        {
            Tag = RECENT,
            Visible = RecentScriptKeys.Any(),
            SortIndex = -10
        };

        foreach (var recentScriptKey in RecentScriptKeys)
        {
            var script = scripts.FirstOrDefault(i => i.Key.Equals(recentScriptKey));
            if (script is null)
                continue;
            if (!string.IsNullOrEmpty(filterReq) && !script.Name.ToLower().Contains(filterReq.ToLower()))
                continue;

            node.Nodes.Add(new TreeNode(script.Name) {Tag = script});
        }

        return node;
    }

    private void UpdateRecentScripts()
    {
        object selectedTagValue = tree?.SelectedNode?.Tag;
        if (selectedTagValue is not TScript script)
            return;

        // Moves an existing key to the front instead of duplicating it.
        if (RecentScriptKeys.Any(s => s.Equals(script.Key)))
            RecentScriptKeys.Remove(script.Key);
        RecentScriptKeys.Insert(0, script.Key);

        // For example, with ten keys, a new selection makes eleven, and the oldest, now at index
        // ten, is removed.
        if (RecentScriptKeys.Count > MAXIMUM_COUNT_RECENT_SCRIPTS)
            RecentScriptKeys.RemoveAt(MAXIMUM_COUNT_RECENT_SCRIPTS);
    }

    private void AddToFavorites(NativeMenuItem item)
    {
        var script = (item.Tag as TreeNode)?.Tag as TScript;

        // A duplicate key is ignored. Otherwise the key goes to the front, and the open Favorites
        // section gets the node directly so the tree need not be rebuilt.
        if (script is null || FavoriteScriptKeys.Contains(script.Key))
            return;
        FavoriteScriptKeys.Insert(0, script.Key);

        var node = tree.Nodes.FindByTagValue(FAVORITES);
        if (node != null)
        {
            node.Nodes.Insert(0, new TreeNode(script.Name) { Tag = script });
            node.Visible = true;
        }
        tree.SuspendDrawing = false;
        tree.RedrawBuffer();
    }

    private void TreeOnNodeAfterTextClicked(object sender, TreeNodeMouseEventArgs ev)
    {
        var node = ev.Node;
        // Only a single right click opens the menu; walking up to the root shows which section the
        // clicked node belongs to.
        if (node is not null && ev.Clicks == 1 && ev.Button is NativeMouseButtons.Right)
        {
            TreeNode rootNode = node;
            while (rootNode.ParentNode is not null)
            {
                rootNode = rootNode.ParentNode;
            }

            var menu = new NativeContextMenu([]);
            // Inside Favorites the menu offers removal, anywhere else adding. The add action does
            // nothing for folder or group nodes, because their Tag is not a script.
            if (rootNode.Tag?.ToString() == FAVORITES)
            {
                menu.Items.Add(CreateNativeMenuItemToRemove(node, FavoriteScriptKeys, "Remove from favorites",
                    FAVORITES));
            }
            else
            {
                menu.Items.Add(CreateNativeMenuItemToAddToFavorites(node));
            }

            // Recent entries also get removal of one item or of the whole list.
            if (rootNode.Tag?.ToString() == RECENT)
            {
                menu.Items.Add(
                    CreateNativeMenuItemToRemove(node, RecentScriptKeys, "Remove from recent", RECENT));
                menu.Items.Add(CreateNativeMenuItemToRemoveAll(node, RecentScriptKeys, "Remove all from recent",
                    RECENT));
            }

            ShowContextMenu(menu);
        }
    }

    private NativeMenuItem CreateNativeMenuItemToRemove(TreeNode selectedNode, List<ScriptKey> scriptKeys, string text, string rootNodeTagValue)
        {
            return new NativeMenuItem
            {
                Text = loc._(text),
                Tag = selectedNode,
                Action = item =>
                {
                    // The key list is updated before the tree. Only the clicked node leaves the
                    // section, and the section hides once its list is empty.
                    object tag = (item.Tag as TreeNode)?.Tag;
                    if (tag is not TScript script)
                        return;
                    scriptKeys.Remove(script.Key);

                    var node = tree.Nodes.FindByTagValue(rootNodeTagValue);
                    if (node is not null)
                    {
                        tree.SuspendDrawing = true;
                        node.Nodes.Remove(selectedNode);
                        node.Visible = scriptKeys.Any();
                        tree.SuspendDrawing = false;
                        tree.RedrawBuffer();
                    }
                }
            };
        }

        private NativeMenuItem CreateNativeMenuItemToRemoveAll(TreeNode selectedNode, List<ScriptKey> scriptKeys, string text, string rootNodeTagValue)
        {
            return new NativeMenuItem
            {
                Text = loc._(text),
                Tag = selectedNode,
                Action = item =>
                {
                    // The list is cleared even when the section root is not in the tree.
                    scriptKeys.Clear();
                    var node = tree.Nodes.FindByTagValue(rootNodeTagValue);
                    if (node is null)
                    {
                        return;
                    }

                    tree.SuspendDrawing = true;
                    node.Nodes.Clear();
                    node.Visible = false;
                    tree.SuspendDrawing = false;
                    tree.RedrawBuffer();
                }
            };
        }

        private NativeMenuItem CreateNativeMenuItemToAddToFavorites(TreeNode node)
        {
            return new NativeMenuItem
            {
                Text = loc._("Add to favorites"), Tag = node, Action = AddToFavorites
            };
        }

    private void AddScript(TreeNode parentNode, TScript strategy, bool skipStrategyFolder = false)
    {
        // Walks the folder path from the top, reusing a folder node with the same text under the
        // current parent or creating one; the predicate stops a script node with that text from
        // being taken as a folder.
        int foldersCount = strategy.Key.FoldersHierarchy.Length;
        // Skipping drops the last folder, so the script sits directly in its parent folder.
        if (skipStrategyFolder)
            foldersCount--;
        for (int i = 0; i < foldersCount; i++)
        {
            string folder = strategy.Key.FoldersHierarchy[i];
            var folderNode = tree.FindNodeByText(parentNode, folder, n => n.Tag is not TScript);

            if (folderNode is null)
            {
                var newNode = new TreeNode(folder);
                parentNode.Nodes.Add(newNode);

                parentNode = newNode;
            }
            else
                parentNode = folderNode;
        }

        parentNode.Nodes.Add(new TreeNode(strategy.Name) { Tag = strategy });
    }

    protected virtual bool IsValidScript(TScript script, string filterReq)
    {
        // Case-insensitive substring match on the name; derived classes can override the match.
        return script.Name.Contains(filterReq, StringComparison.InvariantCultureIgnoreCase);
    }
}
