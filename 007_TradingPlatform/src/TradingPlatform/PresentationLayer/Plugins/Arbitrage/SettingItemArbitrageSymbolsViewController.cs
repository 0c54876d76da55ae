/*
 * Edits a setting that holds an ordered list of arbitrage symbols and two maximum trading
 * quantities, one in the base product and one in the quoting currency. Each symbol gets a row
 * controller kept in symbolViewControllers. Adding a row, or a row's remove and update callbacks,
 * rewrites the setting's Value from the rows that currently validate, records which symbol was
 * added, removed or modified, renumbers indexes and may raise OnValueChanged. The first valid row
 * decides the labels, increments and decimal places of the two quantity fields.
 * UpdateTableVisibility switches between the empty-list view and the table parts after each list
 * change.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TradingPlatform.PresentationLayer.Plugins.Arbitrage
{
    class SettingItemArbitrageSymbolsViewController : SettingItemViewController
    {
        const string HeaderLabelId = "headerLabel";
        const string TableHeaderId = "tableHeader";
        const string ArbitragerItemsId = "arbitragerItems";
        const string WarningLabelId = "warningLabel";
        const string SeparatorId = "separator";

        private readonly ButtonViewController addButton;
        private readonly EmptyListViewController emptyListView;
        private readonly NumericViewController baseMaxQuantityNumeric;
        private readonly NumericViewController quotingMaxQuantityNumeric;
        /// <summary>
        /// Symbol of the first valid row as last set by UpdateFirstSymbol, or null when none
        /// validated; OnSymbolUpdated compares it by reference to detect that the first valid row
        /// changed.
        /// </summary>
        private ArbitrageSymbol firstArbitrageSymbol;
        /// <summary>
        /// Rows in display order; UpdateIndexes copies each row's position into its
        /// ArbitrageSymbol.Index.
        /// </summary>
        private readonly List<넎.ArbitrageSymbolRowViewController> symbolViewControllers;
        /// <summary>
        /// SettingItem cast once to the concrete type so the handlers can reach its quantities and
        /// its added, removed and modified markers.
        /// </summary>
        private readonly SettingItemArbitageSymbols arbitrageSymbolsSettingItem;

        public SettingItemArbitrageSymbolsViewController(IHtmlBindable bindedObject, SettingItem settingItem, string baseId = null)
            : base(bindedObject, settingItem, g.qf.냄냋(), baseId)
        {
            addButton = new ButtonViewController(bindedObject, ElementId);
            // The empty-list view's container id is ElementId plus a suffix; OnInitialize appends
            // two templates to the same container.
            emptyListView = new EmptyListViewController(bindedObject, ElementId + g.qf.냎낣());
            baseMaxQuantityNumeric = new NumericViewController(bindedObject, g.qf.냄낟());
            quotingMaxQuantityNumeric = new NumericViewController(bindedObject, g.qf.냄냆());
            symbolViewControllers = new List<넎.ArbitrageSymbolRowViewController>();
            arbitrageSymbolsSettingItem = SettingItem as SettingItemArbitageSymbols;
        }

        /// <summary>
        /// Builds, initializes and populates a row for the symbol and appends it at the end of
        /// symbolViewControllers. The same three handlers passed to the row here are passed to it
        /// again in OnSymbolRemoved before it is disposed.
        /// </summary>
        private 넎.ArbitrageSymbolRowViewController CreateSymbolViewController(ArbitrageSymbol symbol)
        {
            var symbolViewController = new 넎.ArbitrageSymbolRowViewController(BindedObject, symbol, ElementId + g.qf.냄냘());
            symbolViewController.Initialize();
            symbolViewController.Populate();
            symbolViewController.낿(OnSymbolRemoved);
            symbolViewController.낭(OnSymbolUpdated);
            symbolViewController.냶(OnSymbolModified);
            symbolViewControllers.Add(symbolViewController);
            return symbolViewController;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            // The template ids used here are also used, without ElementId, as element ids in
            // UpdateTableVisibility.
            BindedObject.InsertTemplate(g.qf.냄날(), g.qf.냄남(), ElementId + g.qf.냎낣(), HtmlInsertPosition.BeforeEnd);
            BindedObject.InsertTemplate(g.qf.냄날(), g.qf.냄낺(), ElementId + g.qf.냎낣(), HtmlInsertPosition.BeforeEnd);
            addButton?.Initialize();
            emptyListView?.Initialize();
            baseMaxQuantityNumeric?.Initialize();
            quotingMaxQuantityNumeric?.Initialize();
            // Both quantity fields get a floor of zero; their increments and decimal places come
            // later from UpdateFirstSymbol.
            baseMaxQuantityNumeric.Minimum = quotingMaxQuantityNumeric.Minimum = 0;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            addButton?.Populate();
            emptyListView?.Populate();
            baseMaxQuantityNumeric?.Populate();
            quotingMaxQuantityNumeric?.Populate();
            // Each stored symbol goes through AddSymbol. AddSymbol replaces Value with a new list
            // built from valid rows, so stored symbols that fail validation are dropped from
            // Value. It also raises a value change for each symbol whose Symbol is set.
            foreach (var item in (((SettingItemArbitageSymbols)SettingItem)).Value as List<ArbitrageSymbol>)
                AddSymbol(item);
            // Loaded after the rows, so UpdateFirstSymbol has already set the fields' increments
            // and decimal places from the first valid row.
            baseMaxQuantityNumeric.Value = arbitrageSymbolsSettingItem.BaseMaxTradingQuantity;
            quotingMaxQuantityNumeric.Value = arbitrageSymbolsSettingItem.QuotingMaxTradingQuantity;

            UpdateTableVisibility();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            addButton.Click += OnAddButtonClick;
            // The empty view's button and the add button share one handler, so both append a new
            // symbol.
            emptyListView.ButtonClick += OnAddButtonClick;
            baseMaxQuantityNumeric.ValueChanged += OnBaseMaxQuantityChanged;
            quotingMaxQuantityNumeric.ValueChanged += OnQuotingMaxQuantityChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            addButton.Click -= OnAddButtonClick;
            emptyListView.ButtonClick -= OnAddButtonClick;
            baseMaxQuantityNumeric.ValueChanged -= OnBaseMaxQuantityChanged;
            quotingMaxQuantityNumeric.ValueChanged -= OnQuotingMaxQuantityChanged;
        }

        public override void Localize()
        {
            base.Localize();
            // The header and both button texts use the same localization group; only the add
            // button's text is upper-cased.
            BindedObject.UpdateHtml(ElementId + g.qf.냀낱(), HtmlAction.SetInnerHtml, loc._(g.qf.냄낚(), localizationGroup: g.qf.냄냸()));

            if (addButton != null)
                addButton.Text = loc._(g.qf.냄낸(), localizationGroup: g.qf.냄냸()).ToUpper();

            if (emptyListView != null)
            {
                emptyListView.LabelText = loc._(g.qf.냄낦(), localizationGroup: g.qf.냄냸());
                emptyListView.ButtonText = loc._(g.qf.냄낽(), localizationGroup: g.qf.냄냸());
            }
        }

        public override void Dispose()
        {
            addButton?.Dispose();
            emptyListView?.Dispose();
            // The children are disposed before the base class.
            base.Dispose();
        }

        /// <summary>
        /// With no rows, the empty view shows and the four ElementId-suffixed parts and the two
        /// templates all get the empty-list value. With rows, the empty view hides and the first
        /// two parts get the other value. The third part gets it only while fewer than two rows
        /// validate. The fourth part and the templates get it only while at least one row
        /// validates. For example, three rows with two valid leave only the third part at the
        /// empty-list value; three rows with none valid put the fourth part and the templates there
        /// instead.
        /// </summary>
        private void UpdateTableVisibility()
        {
            // Counted once up front, so IsValid runs for every row on each refresh.
            var validCount = symbolViewControllers.Where(h => h.IsValid().State == ValidateState.Success).Count();
            if (symbolViewControllers.Count == 0)
            {
                emptyListView.Visible = true;
                BindedObject.UpdateHtml(ElementId + g.qf.냄냵(), HtmlAction.SetVisible, g.qf.냕냏());
                BindedObject.UpdateHtml(ElementId + g.qf.냄냘(), HtmlAction.SetVisible, g.qf.냕냏());
                BindedObject.UpdateHtml(ElementId + g.qf.냄냚(), HtmlAction.SetVisible, g.qf.냕냏());
                BindedObject.UpdateHtml(ElementId + g.qf.냄냇(), HtmlAction.SetVisible, g.qf.냕냏());
                BindedObject.UpdateHtml(g.qf.냄남(), HtmlAction.SetVisible, g.qf.냕냏());
                BindedObject.UpdateHtml(g.qf.냄낺(), HtmlAction.SetVisible, g.qf.냕냏());
            }
            else
            {
                emptyListView.Visible = false;
                BindedObject.UpdateHtml(ElementId + g.qf.냄냵(), HtmlAction.SetVisible, g.qf.냕냲());
                BindedObject.UpdateHtml(ElementId + g.qf.냄냘(), HtmlAction.SetVisible, g.qf.냕냲());
                if (validCount < 2)
                    BindedObject.UpdateHtml(ElementId + g.qf.냄냚(), HtmlAction.SetVisible, g.qf.냕냲());
                else
                    BindedObject.UpdateHtml(ElementId + g.qf.냄냚(), HtmlAction.SetVisible, g.qf.냕냏());
                if (validCount > 0)
                {
                    BindedObject.UpdateHtml(ElementId + g.qf.냄냇(), HtmlAction.SetVisible, g.qf.냕냲());
                    BindedObject.UpdateHtml(g.qf.냄남(), HtmlAction.SetVisible, g.qf.냕냲());
                    BindedObject.UpdateHtml(g.qf.냄낺(), HtmlAction.SetVisible, g.qf.냕냲());
                }
                else
                {
                    BindedObject.UpdateHtml(ElementId + g.qf.냄냇(), HtmlAction.SetVisible, g.qf.냕냏());
                    BindedObject.UpdateHtml(g.qf.냄남(), HtmlAction.SetVisible, g.qf.냕냏());
                    BindedObject.UpdateHtml(g.qf.냄낺(), HtmlAction.SetVisible, g.qf.냕냏());
                }
            }
        }

        private void OnAddButtonClick(object sender, EventArgs e)
        {
            AddSymbol(new ArbitrageSymbol());
        }

        /// <summary>
        /// The first valid row is found before the removal, but validSymbol is a deferred query. By
        /// the time Value is rebuilt, it therefore runs over the list without the removed row.
        /// </summary>
        private void OnSymbolRemoved(넎.ArbitrageSymbolRowViewController symbol)
        {
            // All three markers are cleared first, so at most the marker for this change is left
            // set.
            arbitrageSymbolsSettingItem.RemovedSymbol = null;
            arbitrageSymbolsSettingItem.ModifiedSymbol = null;
            arbitrageSymbolsSettingItem.AddedSymbol = null;
            var validSymbol = symbolViewControllers.Where(item => item.IsValid().State == ValidateState.Success);
            var firstValidSymbol = validSymbol.Count() > 0 ? validSymbol.FirstOrDefault() : null;
            var result = symbolViewControllers.Remove(symbol);

            symbol.낒(OnSymbolRemoved);
            symbol.넌(OnSymbolUpdated);
            symbol.냎(OnSymbolModified);
            symbol.Dispose();

            // The next first symbol is picked only if the removed row was the first valid one. If
            // no valid row remains, firstArbitrageSymbol becomes null and the quantity fields keep
            // their old labels.
            if (ReferenceEquals(symbol, firstValidSymbol))
                UpdateFirstSymbol();

            arbitrageSymbolsSettingItem.Value = validSymbol.Select(item => item.ArbitrageSymbol).ToList();

            // RemovedSymbol is set only when the row was actually found in the list.
            if (result)
                arbitrageSymbolsSettingItem.RemovedSymbol = symbol.ArbitrageSymbol;

            UpdateIndexes();

            // A value change is raised only for a removed row that validated and was in the list;
            // removing a row that never validated leaves Value's content as it was.
            if (symbol.IsValid().State == ValidateState.Success && result)
                OnValueChanged(null);

            UpdateTableVisibility();
        }

        /// <summary>
        /// Runs when a row's symbol changes. Unlike OnSymbolModified, it rebuilds Value and decides
        /// the kind of change by comparing valid counts.
        /// </summary>
        private void OnSymbolUpdated(넎.ArbitrageSymbolRowViewController symbol)
        {
            arbitrageSymbolsSettingItem.RemovedSymbol = null;
            arbitrageSymbolsSettingItem.ModifiedSymbol = null;
            arbitrageSymbolsSettingItem.AddedSymbol = null;

            var validSymbol = symbolViewControllers.Where(item => item.IsValid().State == ValidateState.Success);
            // When the edited row is the first valid one, or the first valid row changed, units and
            // precision are refreshed from the current first valid row.
            var firstValidSymbol = validSymbol.Count() > 0 ? validSymbol.FirstOrDefault() : null;
            if (firstValidSymbol == symbol || !ReferenceEquals(firstValidSymbol?.ArbitrageSymbol, firstArbitrageSymbol))
                UpdateFirstSymbol();

            // Read before Value is overwritten. A null or non-list Value counts as zero, so the
            // first row to validate after an empty Value is recorded as added.
            var previousValidSymbols = (arbitrageSymbolsSettingItem.Value as List<ArbitrageSymbol>);
            var previousValidSymbolsCount = previousValidSymbols != null ? previousValidSymbols.Count : 0;

            arbitrageSymbolsSettingItem.Value = validSymbol.Select(item => item.ArbitrageSymbol).ToList();

            // A higher valid count means the row just became valid and counts as added; a lower one
            // means it became invalid and counts as removed; otherwise it is a modification. For
            // example, 2 before and 3 now marks it added.
            if (previousValidSymbolsCount < validSymbol.Count())
                arbitrageSymbolsSettingItem.AddedSymbol = symbol.ArbitrageSymbol;
            else if (previousValidSymbolsCount > validSymbol.Count())
                arbitrageSymbolsSettingItem.RemovedSymbol = symbol.ArbitrageSymbol;
            else
                arbitrageSymbolsSettingItem.ModifiedSymbol = symbol.ArbitrageSymbol;

            UpdateIndexes();
            // Raised here even when the valid count is unchanged.
            OnValueChanged(null);
            UpdateTableVisibility();
        }

        /// <summary>
        /// Marks the row as modified without rebuilding Value, renumbering or refreshing
        /// visibility; a value change is raised only while the row validates.
        /// </summary>
        private void OnSymbolModified(넎.ArbitrageSymbolRowViewController symbol)
        {
            arbitrageSymbolsSettingItem.RemovedSymbol = null;
            arbitrageSymbolsSettingItem.ModifiedSymbol = symbol.ArbitrageSymbol;
            arbitrageSymbolsSettingItem.AddedSymbol = null;

            if (symbol.IsValid().State == ValidateState.Success)
                OnValueChanged(null);
        }

        private void OnQuotingMaxQuantityChanged(ViewController _)
        {
            // Writes back and raises a change only when the field differs from the stored
            // quantity, so a field set to its stored value, as in OnPopulate, changes nothing. The
            // change passes this as its source, while row-driven changes pass null.
            if (arbitrageSymbolsSettingItem.QuotingMaxTradingQuantity != quotingMaxQuantityNumeric.Value)
            {
                arbitrageSymbolsSettingItem.QuotingMaxTradingQuantity = quotingMaxQuantityNumeric.Value;
                OnValueChanged(this);
            }
        }

        private void OnBaseMaxQuantityChanged(ViewController _)
        {
            if (arbitrageSymbolsSettingItem.BaseMaxTradingQuantity != baseMaxQuantityNumeric.Value)
            {
                arbitrageSymbolsSettingItem.BaseMaxTradingQuantity = baseMaxQuantityNumeric.Value;
                OnValueChanged(this);
            }
        }

        /// <summary>
        /// Appends a row, refreshes visibility, picks the first symbol if none is known yet,
        /// rebuilds Value from valid rows and renumbers. AddedSymbol and a value change follow only
        /// when the symbol already has a Symbol.
        /// </summary>
        private void AddSymbol(ArbitrageSymbol symbol)
        {
            arbitrageSymbolsSettingItem.RemovedSymbol = null;
            arbitrageSymbolsSettingItem.ModifiedSymbol = null;
            arbitrageSymbolsSettingItem.AddedSymbol = null;

            CreateSymbolViewController(symbol);
            UpdateTableVisibility();
            var validSymbol = symbolViewControllers.Where(item => item.IsValid().State == ValidateState.Success);

            // Runs only while no first symbol is known, so a row added after a valid one never
            // changes the quantity fields' units.
            if (firstArbitrageSymbol == null)
                UpdateFirstSymbol();

            arbitrageSymbolsSettingItem.Value = validSymbol.Select(item => item.ArbitrageSymbol).ToList();
            UpdateIndexes();

            if (symbol.Symbol != null)
            {
                arbitrageSymbolsSettingItem.AddedSymbol = symbol;
                OnValueChanged(null);
            }
        }

        /// <summary>
        /// Takes the first row in list order that validates. For example, rows [invalid, A, B] with
        /// A and B valid give A, so the base field is labelled with A's product name and steps by
        /// that product's MinimumChange. With no valid row, firstArbitrageSymbol becomes null and
        /// the setting's FirstArbitrageSymbol and all field settings stay as they were.
        /// </summary>
        private void UpdateFirstSymbol()
        {
            var validSymbols = symbolViewControllers.Where(item => item.IsValid().State == ValidateState.Success);
            var validSymbol = validSymbols.Count() > 0 ? validSymbols.FirstOrDefault() : null;

            firstArbitrageSymbol = validSymbol?.ArbitrageSymbol;
            if (firstArbitrageSymbol != null)
            {
                arbitrageSymbolsSettingItem.FirstArbitrageSymbol = firstArbitrageSymbol;
                baseMaxQuantityNumeric.Label = g.qf.냄넁() + firstArbitrageSymbol.Symbol.Product.Name + g.qf.냬();
                quotingMaxQuantityNumeric.Label = g.qf.냄넏() + firstArbitrageSymbol.Symbol.QuotingCurrency.Name + g.qf.냬();
                baseMaxQuantityNumeric.Increment = (decimal)firstArbitrageSymbol.Symbol.Product.MinimumChange;
                quotingMaxQuantityNumeric.Increment = (decimal)firstArbitrageSymbol.Symbol.QuotingCurrency.MinimumChange;
                baseMaxQuantityNumeric.DecimalPlaces = firstArbitrageSymbol.Symbol.Product.Precision;
                quotingMaxQuantityNumeric.DecimalPlaces = firstArbitrageSymbol.Symbol.QuotingCurrency.Precision;
            }
        }

        private void UpdateIndexes()
        {
            // Index follows list position from 0; after the second of three rows is removed, the
            // last row's index drops from 2 to 1.
            for (int i = 0; i < symbolViewControllers.Count; i++)
                symbolViewControllers[i].ArbitrageSymbol.Index = i;
        }
    }
}
