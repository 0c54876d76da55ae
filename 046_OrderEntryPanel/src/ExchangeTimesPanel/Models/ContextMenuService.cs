/*
 * Builds the panel's context menus from a list of exchanges and turns clicks on their items into
 * events for the owning code. GetContextMenu groups the exchanges into one submenu per group. Each
 * submenu holds a checkable "all" item, a separator, then one checkable item per exchange. Every
 * item in a submenu carries the group item in its Tag, so the click handlers can reach its
 * siblings. GetItemContextMenu reuses that menu and puts move and hide actions for one named bar
 * above it. Localize should run before any menu is built, since the item texts come from it and
 * ItemAct finds the "all" item by comparing against that text.
 */
namespace ExchangeTimesPanel.Models
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// Provides worker for context menu in panel.
    /// </summary>
    internal sealed class ContextMenuService
    {
        /// <summary>
        /// The list is held by reference, so each menu build reflects exchanges added to it later
        /// and their current IsChecked values.
        /// </summary>
        private readonly List<Exchange> availableExchanges;

        /// <summary>
        /// Initialize a new instance of <see cref="ContextMenuService"/> class.
        /// </summary>
        public ContextMenuService()
        {
        }

        /// <summary>
        /// Initialize a new instance of <see cref="ContextMenuService"/> class.
        /// </summary>
        /// <param name="availableExchanges">The avaliable exchanges.</param>
        public ContextMenuService(List<Exchange> availableExchanges)
        {
            this.availableExchanges = availableExchanges;
        }

        public string AllMenuItemName { get; private set; }

        public string HideMenuItemName { get; private set; }

        public string MoveMenuItemName { get; private set; }

        internal event Action<NativeMenuItem> OnExchangeItemClick;

        internal event Action<NativeMenuItem> OnAllExchangeItemClick;

        internal event Action<ItemContextParams> OnHideExchangeClick;

        internal event Action<ItemContextParams> OnMoveExchangeClick;

        /// <summary>
        /// Populates context menu items.
        /// </summary>
        internal NativeContextMenu GetContextMenu()
        {
            // GroupBy yields groups in the order their first exchange appears in the list, and
            // keeps list order within each group.
            IEnumerable<IGrouping<string, Exchange>> groupedExchanges = this.availableExchanges.GroupBy(ex => ex.Info.Group);
            var items = new List<NativeMenuItem>();

            foreach (IGrouping<string, Exchange> group in groupedExchanges)
            {
                // Text is localized, but Tag keeps the raw group key for event handlers that need
                // to identify the group.
                var groupItem = new NativeMenuItem
                {
                    Text = loc._(group.Key),
                    Items = new(),
                    Tag = group.Key
                };

                var exchanges = new List<NativeMenuItem>
                {
                    new()
                    {
                        // The "all" item starts checked only when every exchange in the group is
                        // checked, so an empty check state on any one leaves it unchecked.
                        Text = this.AllMenuItemName,
                        IsCheckable = true,
                        Checked = group.All(ex => ex.IsChecked),
                        Tag = groupItem,
                        Action = this.SelectAllAct,
                        ClickType = NativeMenuClickType.LeftClick,
                    },
                    new NativeMenuSeparator(),
                };

                foreach (Exchange ex in group)
                {
                    // Each exchange item points back to the group item through Tag, which is how
                    // ItemAct finds the "all" item to resync it.
                    exchanges.Add(new NativeMenuItem
                    {
                        Text = ex.Info.Name,
                        Action = this.ItemAct,
                        IsCheckable = true,
                        Checked = ex.IsChecked,
                        Tag = groupItem,
                        ClickType = NativeMenuClickType.LeftClick,
                    });
                }

                // The children are assigned after creation because each child's Tag must already
                // reference this group item.
                groupItem.Items = exchanges;
                items.Add(groupItem);
            }

            return new NativeContextMenu(Array.Empty<NativeMenuItem>()) { Items = items };
        }

        /// <summary>
        /// Populate context menu items for exchange bar.
        /// </summary>
        internal NativeContextMenu GetItemContextMenu(string group, string name)
        {
            // Extend base context menu.
            NativeContextMenu contextMenu = this.GetContextMenu();
            // Both bar actions share one parameters object naming the exchange the menu was opened
            // on.
            var exchange = new ItemContextParams { Group = group, Name = name };

            // Insert actions for exchange bar.
            contextMenu.Items.InsertRange(0, new List<NativeMenuItem>
            {
                new()
                {
                    Text = this.MoveMenuItemName,
                    Action = this.OnTop,
                    Tag = exchange,
                },
                new()
                {
                    Text = this.HideMenuItemName,
                    Action = this.Hide,
                    Tag = exchange
                },
                new NativeMenuSeparator { Text = "separ" },
            });

            return contextMenu;
        }

        public void Localize()
        {
            // These strings are both the visible labels and the key ItemAct uses to locate the
            // "all" item among a group's children.
            this.AllMenuItemName = loc._("ALL");
            this.HideMenuItemName = loc._("Hide this bar");
            this.MoveMenuItemName = loc._("Move to Top");
        }

        private void Hide(NativeMenuItem item)
        {
            // Get if item is exchange bar.
            if (item.Tag is ItemContextParams exInfo)
            {
                // Clicks on items whose Tag is not an ItemContextParams raise no event.
                this.OnHideExchangeClick?.Invoke(exInfo);
            }
        }

        private void OnTop(NativeMenuItem item)
        {
            if (item.Tag is ItemContextParams exInfo)
            {
                this.OnMoveExchangeClick?.Invoke(exInfo);
            }
        }

        /// <summary>
        /// Select or unselect all exchanges in group.
        /// </summary>
        private void SelectAllAct(NativeMenuItem item)
        {
            // The "all" item's Checked state is copied to every child of the group, which includes
            // the "all" item itself and the separator.
            foreach (NativeMenuItem child in ((NativeMenuItem)item.Tag).Items)
            {
                child.Checked = item.Checked;
            }

            // Subscribers receive the group item, whose Tag holds the raw group key.
            this.OnAllExchangeItemClick?.Invoke((NativeMenuItem)item.Tag);
        }

        /// <summary>
        /// Select or unselect exchange.
        /// </summary>
        private void ItemAct(NativeMenuItem item)
        {
            var ownerItem = item.Tag as NativeMenuItem;

            NativeMenuItem allItem = ownerItem.Items.Find(i => i.Text == this.AllMenuItemName);

            if (allItem != null)
            {
                // SkipWhile drops the leading "all" item and separator. For children [ALL,
                // separator, A checked, B unchecked], this leaves A and B, so ALL becomes
                // unchecked.
                IEnumerable<NativeMenuItem> exchanges = ownerItem.Items.SkipWhile(i => i.Text == this.AllMenuItemName || i is NativeMenuSeparator);
                allItem.Checked = exchanges.All(i => i.Checked);
            }

            // The event fires after the "all" item is resynced, so handlers see a consistent group
            // state.
            this.OnExchangeItemClick?.Invoke(item);
        }
    }
}
