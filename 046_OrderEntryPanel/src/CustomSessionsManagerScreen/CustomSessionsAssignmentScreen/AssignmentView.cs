/*
 * Drives an HTML form through controllers for its elements: drop-downs for connection, exchange,
 * account, assignment type and container, a symbol lookup, and cancel and assign buttons. The
 * constructor creates every controller against the shared browser and readies it. BindContext then
 * ties each controller's properties to named values of the bound context, using converters that
 * turn arrays into combo items and plain values into enabled or visible flags. These flags chain
 * together: a real connection enables the account and exchange lists, a non-null exchange enables
 * the assignment type, and only the Specific assignment type shows the symbol lookup, whose
 * filtration follows both connection and exchange.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using System.Data;
using CustomSessionsManagerScreen.Misc;
using CustomSessionsManagerScreen.Converters;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using static TradingPlatform.BusinessLayer.loc;

namespace CustomSessionsManagerScreen.CustomSessionsAssignmentScreen
{
    public class AssignmentView : BindableView, ILocalizable
    {
        #region Properties
        /// <summary>
        /// Sentinel text used as the first item of the connection, account and exchange lists. The
        /// enabled converters compare the connection value against it, so picking this item
        /// disables the account and exchange lists.
        /// </summary>
        internal const string ALL = "All";
        /// <summary>
        /// Read only inside Localize to build the container label, so it must be set before
        /// Localize runs to take effect.
        /// </summary>
        public string TemplatesLabel { get; set; }
        #endregion Properties

        #region Private fields

        private readonly DropDownViewController connectionDropDown;
        private readonly DropDownViewController accountDropDown;
        private readonly DropDownViewController exchangeDropDown;
        private readonly DropDownViewController symbolAssignmentTypeDropDown;        
        private readonly SymbolLookupViewController symbolController;
        private readonly DropDownViewController containerDropDown;              
        private readonly ButtonViewController cancelButton;
        private readonly ButtonViewController assignButton;

        #endregion Private fields

        #region Constructors

        /// <summary>
        /// Every controller gets the same browser and its own element id, then Initialize and then
        /// Populate, in that order. A new element should follow the same three steps and also be
        /// disposed in Dispose.
        /// </summary>
        public AssignmentView(IHtmlBindable browser)
        {
            this.connectionDropDown = new DropDownViewController(browser, "connection");
            this.connectionDropDown.Initialize();
            this.connectionDropDown.Populate();

            this.exchangeDropDown = new DropDownViewController(browser, "exchange");
            this.exchangeDropDown.Initialize();
            this.exchangeDropDown.Populate();

            this.accountDropDown = new DropDownViewController(browser, "account") { VisibilityElementId = "account" };
            this.accountDropDown.Initialize();
            this.accountDropDown.Populate();

            // The assignment-type items are a fixed list built here, unlike the other lists, which
            // are filled later by bindings. Each SymbolAssignmentType value becomes an item whose
            // text is its localized description and whose value is the enum value itself. The list
            // is set in the initializer, so it is in place before Initialize and Populate run.
            this.symbolAssignmentTypeDropDown = new DropDownViewController(browser, "assignmentType")
            {
                Items = Enum.GetValues(typeof(SymbolAssignmentType)).Cast<SymbolAssignmentType>().Select(t => new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(_(t.GetDescription()), t)).ToList(),
                VisibilityElementId = "assignmentType",
            };
            this.symbolAssignmentTypeDropDown.Initialize();
            this.symbolAssignmentTypeDropDown.Populate();

            this.symbolController = new SymbolLookupViewController(browser, "symbol");
            this.symbolController.Initialize();
            this.symbolController.Populate();

            this.containerDropDown = new DropDownViewController(browser, "container");
            this.containerDropDown.Initialize();
            this.containerDropDown.Populate();

            this.cancelButton = new ButtonViewController(browser, "cancel");
            this.cancelButton.Initialize();
            this.cancelButton.Populate();

            this.assignButton = new ButtonViewController(browser, "assign");
            this.assignButton.Initialize();
            this.assignButton.Populate();
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Calls the base first. It then registers bindings one by one, and each binding calls
        /// ApplyValue so the current context value reaches the page at once rather than on the next
        /// change.
        /// </summary>
        protected override void BindContext()
        {
            base.BindContext();

            // Bind connectionDropDown.items to connections
            this.Bind(this.connectionDropDown, Properties.items.ToString(), @"connections").WithConvertor(new ValueConverter<string[]>(connections =>
            {
                // The "All" item always comes first and carries no value, followed by one item per
                // connection id whose text is looked up by id. If the lookup finds no connection,
                // the ?. leaves that item's text null. Example: ids ["a","b"] give three items:
                // All, the name of a, and the name of b.
                var list = new List<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem> { new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(ALL) };
                list.AddRange(connections.Select(c => new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(Core.Instance.Connections[c]?.Name, c)));
                return list;
            })).ApplyValue();

            // Bind connectionDropDown.selectedItem to connection
            this.Bind(this.connectionDropDown, Properties.selectedItem.ToString(), @"connection").WithConvertor(new ConnectionIdToComboItemConverter()).ApplyValue();

            // Bind accountDropDown.items to accounts
            this.Bind(this.accountDropDown, Properties.items.ToString(), @"accounts").WithConvertor(new ValueConverter<Account[]>(accounts =>
            {
                var list = new List<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem> { new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(ALL) };
                list.AddRange(accounts.Select(e => new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(e.Name, e)));
                return list;
            })).ApplyValue();

            // Bind accountDropDown.selectedItem to account
            this.Bind(this.accountDropDown, Properties.selectedItem.ToString(), @"account").WithConvertor(new AccountIdToComboItemConverter()).ApplyValue();
            // The account list is enabled only for a real connection. A null, empty or "All"
            // connection gives false. For example, "All" disables the list and any other id
            // enables it.
            this.Bind(this.accountDropDown, Properties.enabled.ToString(), @"connection").WithConvertor(new ValueConverter<string>(c => !string.IsNullOrEmpty(c) && c != ALL)).ApplyValue();

            // Bind exchangeDropDown.items to exchanges
            this.Bind(this.exchangeDropDown, Properties.items.ToString(), @"exchanges").WithConvertor(new ValueConverter<Exchange[]>(exchanges =>
            {
                var list = new List<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem> { new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(ALL) };
                list.AddRange(exchanges.Select(e => new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(e.ExchangeName, e)));
                return list;
            })).ApplyValue();

            // Bind exchangeDropDown.selectedItem to exchange
            this.Bind(this.exchangeDropDown, Properties.selectedItem.ToString(), @"exchange").WithConvertor(new ExchangeToComboItemConverter()).ApplyValue();
            // Uses the same rule as the account list, so both lists switch on and off together as
            // the connection changes.
            this.Bind(this.exchangeDropDown, Properties.enabled.ToString(), @"connection").WithConvertor(new ValueConverter<string>(c => !string.IsNullOrEmpty(c) && c != ALL)).ApplyValue();

            // Bind symbolAssignmentTypeDropDown.selectedItem to symbolAssignmentType
            this.Bind(this.symbolAssignmentTypeDropDown, Properties.selectedItem.ToString(), @"symbolAssignmentType").WithConvertor(new EnumToComboItemConverter()).ApplyValue();
            // Depends on the exchange value rather than the connection. The assignment type stays
            // disabled until the context holds a non-null exchange.
            this.Bind(this.symbolAssignmentTypeDropDown, Properties.enabled.ToString(), @"exchange").WithConvertor(new ValueConverter<Exchange>(e => e != null)).ApplyValue();

            // Bind symbolController.symbol to symbol
            this.Bind(this.symbolController, Properties.symbol.ToString()).ApplyValue();

            // Bind symbolController.visible to symbolAssignmentType
            this.Bind(this.symbolController, Properties.visible.ToString(), @"symbolAssignmentType").WithConvertor(new ValueConverter<SymbolAssignmentType>(t => t == SymbolAssignmentType.Specific)).ApplyValue();

            // Bind symbolController.filtration.connection to connection
            this.Bind(this.symbolController, Properties.filtration.ToString(), @"connection").WithConvertor(new SymbolFiltrationConverter()).ApplyValue();

            // Bind symbolController.filtration.exchange to exchange
            this.Bind(this.symbolController, Properties.filtration.ToString(), @"exchange").WithConvertor(new SymbolFiltrationConverter()).ApplyValue();

            // Bind containers items to containers
            this.Bind(this.containerDropDown, Properties.items.ToString(), @"containers").WithConvertor(new ValueConverter<TradingPlatform.BusinessLayer.Abstractions.Misc.IContainer[]>(list => list
                .Select(c => new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(c.Name, c))
                .ToList()))
                .ApplyValue();

            // Bind container selected item
            this.Bind(this.containerDropDown, Properties.selectedItem.ToString(), @"container").WithConvertor(new ContainerToComboItemConverter()).ApplyValue();

            // Bind cancel button command
            this.Bind(this.cancelButton, Properties.command.ToString(), @"cancelCommand").ApplyValue();

            // Bind assign button command
            this.Bind(this.assignButton, Properties.command.ToString()).ApplyValue();

            // Bind assign button enabled
            this.Bind(this.assignButton, Properties.enabled.ToString(), "isValid").ApplyValue();
        }

        /// <summary>
        /// Every flag defaults to true, so a call with no arguments shows all three drop-downs. The
        /// symbol flag hides only the assignment-type drop-down. The symbol lookup's own visibility
        /// stays bound to the assignment type.
        /// </summary>
        public void UpdateVisibilityItems(bool accountVisible = true, bool exchangeVisible = true, bool symbolVisible = true)
        {
            this.accountDropDown.Visible = accountVisible;
            this.exchangeDropDown.Visible = exchangeVisible;
            this.symbolAssignmentTypeDropDown.Visible = symbolVisible;
        }

        #endregion Methods

        #region implements ILocalizable

        /// <summary>
        /// Disposes the base view first, then all eight controllers. Any controller added in the
        /// constructor needs a matching line here.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            this.connectionDropDown.Dispose();
            this.exchangeDropDown.Dispose();
            this.accountDropDown.Dispose();
            this.symbolAssignmentTypeDropDown.Dispose();
            this.symbolController.Dispose();
            this.containerDropDown.Dispose();
            this.cancelButton.Dispose();
            this.assignButton.Dispose();
        }

        /// <summary>
        /// Sets every label and button text through the translation call. The assignment-type
        /// drop-down is labeled "Symbol", and the symbol lookup gets no label of its own here.
        /// </summary>
        public void Localize()
        {
            this.connectionDropDown.Label = _("Connection");
            this.exchangeDropDown.Label = _("Exchange");
            this.accountDropDown.Label = _("Account");
            this.symbolAssignmentTypeDropDown.Label = _("Symbol");
            this.containerDropDown.Label = _(this.TemplatesLabel);
            this.cancelButton.Text = _("Cancel");
            this.assignButton.Text = _("Assign");
        }
        #endregion implements ILocalizable
    }
}
