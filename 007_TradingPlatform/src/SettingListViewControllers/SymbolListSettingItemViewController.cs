/*
 * Edits a list setting whose entries are symbol setting items, with one SymbolItemViewController
 * row per entry, on top of the generic add/remove list controller. Populate rebuilds the rows from
 * the list value. The add button appends a new entry to that same list and adds a row for it. A
 * remove request deletes the row's entry from the list, and the base class then raises a change
 * and repopulates.
 */
namespace SettingListViewControllers {
    internal sealed class SymbolListSettingItemViewController : SettingViewControllers.ListSettingItemViewController {
        private readonly TradingPlatform.BusinessLayer.SettingItemList settingItemList;

        /// <summary>
        /// The setting is also kept as a SettingItemList so later methods can reach its Value list
        /// without casting again.
        /// </summary>
        public SymbolListSettingItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string containerId = null) : base(bindedObject, settingItem, containerId) => settingItemList = settingItem as TradingPlatform.BusinessLayer.SettingItemList;

        protected override void OnPopulate() {
            base.OnPopulate();

            // Rows from an earlier populate are unhooked and disposed, and their container is
            // emptied, so a repopulate does not duplicate rows.
            ClearItems();

            // Every entry that is a SettingItemSymbol is shown, including entries with no symbol
            // chosen yet.
            foreach (TradingPlatform.BusinessLayer.SettingItem? item in settingItemList.Value as System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>)
                if (item is TradingPlatform.BusinessLayer.SettingItemSymbol symbolItem) {
                    SettingViewControllers.SymbolItemViewController controller = new(BindedObject, symbolItem, itemsContainerId);
                    AddItem(controller);
                }

            // The header is shown only if at least one entry produced a row.
            UpdateHeaderVisibility();
        }

        public override void Localize() {
            base.Localize();

            BindedObject.UpdateHtml(headerElementId, TradingPlatform.PresentationLayer.Plugins.HtmlAction.SetInnerHtml, TradingPlatform.BusinessLayer.loc._(g.qf.낟냄(), null, g.qf.냖냱()));
        }

        public override void Dispose() {
            ClearItems();

            base.Dispose();
        }

        protected override void OnAddClick(object sender, System.EventArgs e) {
            System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> list = settingItemList.Value as System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>;
            // The name is a fixed prefix plus the count before adding, plus one: with 2 entries
            // the new one ends in 3. A null value means no symbol is selected yet. Suffixes can
            // repeat: remove one of 3 entries, add one, and it ends in 3 again.
            TradingPlatform.BusinessLayer.SettingItemSymbol symbolItem = new($"{g.qf.낟냋()}{list.Count + 1}", null);
            list.Add(symbolItem);
            SettingViewControllers.SymbolItemViewController controller = new(BindedObject, symbolItem, itemsContainerId);
            AddItem(controller);
            UpdateHeaderVisibility();

            // The change is raised only after both the list and the rows are updated.
            OnValueChanged();
        }

        protected override void OnItemRemoveRequested(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender, System.EventArgs e) {
            (settingItemList.Value as System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>).Remove((sender as SettingViewControllers.SymbolItemViewController).SymbolSettingItem);

            base.OnItemRemoveRequested(sender, e);
        }
    }
}
