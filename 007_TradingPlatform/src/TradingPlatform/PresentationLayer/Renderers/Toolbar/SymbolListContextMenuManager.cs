/*
 * Builds and opens a context menu that offers to save the given symbols as a new watchlist or to
 * act on existing symbol lists. The symbol lists from Core are split into loaded ones, which
 * cannot be modified, and stored ones, which can. Loaded lists are nested under group submenus
 * built from their Group path. Each list gets a submenu whose entries carry the list in Tag. The
 * click handlers read that Tag and either raise an event or open a dialog plugin. When there are
 * no symbol lists, or OnlySaveSymbolList is set, no menu is shown and the new-watchlist flow
 * starts directly.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Resources = TradingPlatform.PresentationLayer.Renderers.Toolbar.ResourceStrings; // the holder Resources.Resources (Missing/Renderers/Toolbar/ResourceStrings)

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public class SymbolListContextMenuManager
    {
        /// <summary>
        /// When true, ShowContextMenu skips the menu and calls NewClick.
        /// </summary>
        public bool OnlySaveSymbolList { get; set; }
        /// <summary>
        /// Both lists are filtered from Core on every access and returned as fresh arrays, so they
        /// reflect the current lists each time.
        /// </summary>
        public IList<SymbolList> LoadedSymbolLists => Core.Instance.SymbolList.Where(a => !a.AllowToModify).ToArray();
        public IList<SymbolList> StoredSymbolLists => Core.Instance.SymbolList.Where(a => a.AllowToModify).ToArray();
        public event Action<SymbolList> OnAppendToWatchlistClick;
        public event Action<SymbolList> OnReplaceToWatchlistClick;
        public event Action<SymbolList> OnSymbolListRemove;
        public SymbolListContextMenuManager()
        {
            OnlySaveSymbolList = false;
        }

        /// <summary>
        /// Asks for confirmation first. Only a Yes removes the list from Core by name and then
        /// raises OnSymbolListRemove.
        /// </summary>
        private void RemoveClick(NativeMenuItem a)
        {
            // Menu items without a SymbolList tag are ignored; the other click handlers check the
            // same way.
            if (a?.Tag is not SymbolList symbol) return;
            Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
            {
                Buttons = MessageBoxButton.YesNo,
                Message = loc._(string.Format(Resources.Resources.RemoveWatchlistQuestion, symbol.Name), null, Resources.Resources.TitleDelete),
                Callback = result =>
            {
                if (result == MessageBoxResult.Yes)
                {
                    Core.Instance.RemoveSymbolList(symbol.Name);
                    OnSymbolListRemove?.Invoke(symbol);
                }
            }
            }, GetHashCode().ToString());
        }

        /// <summary>
        /// Opens the SymbolListAddDialog plugin on the tagged list, with edit title and button
        /// texts.
        /// </summary>
        private void SettingsClick(NativeMenuItem a)
        {
            if (a?.Tag is not SymbolList symbol) return;
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "SymbolListAddDialog",
                Parameters = new PluginParameters("SymbolList", symbol)
                    .Add("Title", loc._("Edit Watchlist", null, Resources.Resources.TitleManage))
                    .Add("OkButton", loc._("Edit Watchlist", null, Resources.Resources.TitleEdit))
            });
        }

        private void AppendClick(NativeMenuItem a)
        {
            if (a?.Tag is not SymbolList symbol) return;
            OnAppendToWatchlistClick?.Invoke(symbol);
        }

        private void ReplaceToClick(NativeMenuItem a)
        {
            if (a?.Tag is not SymbolList symbol) return;
            OnReplaceToWatchlistClick?.Invoke(symbol);
        }

        public void ShowContextMenu(IEnumerable<Symbol> symbols, Point startPoint = default(Point))
        {
            // The first entry, creating a new watchlist, is enabled only when symbols is non-null
            // and non-empty.
            var menu = new NativeContextMenu(Array.Empty<NativeMenuItem>())
            {
                Items = new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        Text = loc._("Add to new Watchlist", null, Resources.Resources.MenuPopupAddToNewWatchlist),
                        Action = _ => NewClick(symbols),
                        Enabled = symbols != null && symbols.Any(),
                    }
                }
            };
            if (Core.Instance.SymbolList.Length > 0 && !OnlySaveSymbolList)
            {
                menu.Items.Add(new NativeMenuSeparator());
                // Maps each cumulative group path to its submenu, so lists sharing a group or a
                // parent group share the same submenu nodes.
                var groupMenuItems = new Dictionary<string, NativeMenuItem>();
                foreach (var sl in LoadedSymbolLists)
                {
                    // Lists with no group go straight into the top-level menu.
                    var currentItems = menu.Items;
                    if (!string.IsNullOrEmpty(sl.Group))
                    {
                        NativeMenuItem groupItem;
                        // A failed lookup leaves groupItem null, so the first missing level below
                        // is added to the top menu.
                        if (!groupMenuItems.TryGetValue(sl.Group, out groupItem))
                        {
                            var items = sl.Group.Split(Path.DirectorySeparatorChar);
                            var currentGroup = string.Empty;
                            foreach (var item in items)
                            {
                                // The key joins levels with a backslash, and TrimStart drops the
                                // leading one. Where the separator is a backslash, "Stocks\US"
                                // yields the keys "Stocks" and "Stocks\US". The second is nested
                                // under the first.
                                currentGroup = (currentGroup + "\\" + item).TrimStart('\\');
                                if (!groupMenuItems.ContainsKey(currentGroup))
                                {
                                    var newGroupItem = new NativeMenuItem
                                    {
                                        Text = item,
                                        Items = new List<NativeMenuItem>()
                                    };
                                    groupMenuItems[currentGroup] = newGroupItem;
                                    if (groupItem == null)
                                        menu.Items.Add(newGroupItem);
                                    else
                                        groupItem.Items.Add(newGroupItem);

                                    groupItem = newGroupItem;
                                }
                                else
                                    groupItem = groupMenuItems[currentGroup];
                            }
                            // After the loop groupItem is the deepest level, which receives the
                            // list.
                            groupItem = groupMenuItems[currentGroup];
                        }
                        currentItems = groupItem.Items;
                    }
                    // In each list's submenu, the first entry raises OnAppendToWatchlistClick. The
                    // second raises OnReplaceToWatchlistClick and is enabled only when there are
                    // symbols.
                    currentItems.Add(new NativeMenuItem
                    {
                        Text = sl.Name,
                        ClickType = NativeMenuClickType.Classic,
                        Items = new List<NativeMenuItem>
                        {
                            new NativeMenuItem
                            {
                                Text = loc._("Order Option Selector", null, Resources.Resources.MenuPopupSettings),
                                Action = AppendClick,
                                Tag = sl,
                            },
                            new NativeMenuItem
                            {
                                Text = loc._("Append", null, Resources.Resources.MenuPopupAppendTo),
                                Action = ReplaceToClick,
                                Tag = sl,
                                Enabled = symbols != null && symbols.Any(),
                            }
                        }
                    });
                }
                // A separator goes between loaded and stored lists only when loaded lists exist.
                if (LoadedSymbolLists.Count > 0)
                    menu.Items.Add(new NativeMenuSeparator());
                // Stored lists sit ungrouped at the top level. Besides the two entries loaded
                // lists have, they add one that opens the settings dialog and one that asks to
                // remove the list.
                foreach (var sl in StoredSymbolLists)
                {
                    menu.Items.Add(new NativeMenuItem
                    {
                        Text = sl.Name,
                        ClickType = NativeMenuClickType.Classic,
                        Items = new List<NativeMenuItem>
                        {
                            new NativeMenuItem
                            {
                                Text = loc._("Order Option Selector", null, Resources.Resources.MenuPopupSettings),
                                Action = AppendClick,
                                Tag = sl,
                            },
                            new NativeMenuItem
                            {
                                Text = loc._("Append", null, Resources.Resources.MenuPopupAppendTo),
                                Action = ReplaceToClick,
                                Tag = sl,
                                Enabled = symbols != null && symbols.Any(),
                            },
                            new NativeMenuSeparator(),
                            new NativeMenuItem
                            {
                                Text = loc._("Replace to...", null, Resources.Resources.MenuPopupReplaceTo),
                                Action = SettingsClick,
                                Tag = sl,
                            },
                            new NativeMenuItem
                            {
                                Text = loc._("Edit", null, Resources.Resources.MenuPopupEdit),
                                Action = RemoveClick,
                                Tag = sl,
                            }
                        }
                    });
                }
                var parameters = new PluginParameters()
                    .Add("Menu", menu)
                    .Add("Type", NativeWindowDefaultPositionType.ManualWithCorrectingScreenBorders_CenterByPoint);
                // A point equal to default (0,0) is treated as not given, so no StartPoint is
                // passed in that case.
                if (startPoint != default(Point))
                    parameters.Add("StartPoint", startPoint);
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "NativeContextMenu",
                    Parameters = parameters
                });
            }
            else
                NewClick(symbols);
        }

        /// <summary>
        /// A null symbols does nothing, but an empty one still goes on. If stored lists exist, the
        /// load dialog opens with the symbols. Otherwise the add dialog opens on a new list named
        /// "Default" holding them.
        /// </summary>
        private void NewClick(IEnumerable<Symbol> symbols)
        {
            if (symbols == null) return;
            if (StoredSymbolLists.Count > 0)
            {
                var parameters = new PluginParameters().Add("Symbols", symbols);
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "SymbolListLoadDialog",
                    Parameters = parameters
                });
            }
            else
            {
                var slN = new SymbolList("Default", symbols);
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "SymbolListAddDialog",
                    Parameters = new PluginParameters("SymbolList", slN)
                    .Add("Title", "Create Watchlist")
                       .Add("OkButton", "Create Watchlist")
                });
            }
        }
    }
}
