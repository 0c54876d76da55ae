/*
 * Edits one arbitrage symbol entry as a row of child controls: a symbol lookup, an account lookup,
 * a selection checkbox, a commission field and a remove button. Each child's element id is this
 * row's ElementId followed by a fixed suffix. Initialize inserts three child templates and
 * initializes the children, and populate copies the model's values into them. Each change handler
 * writes its control's value straight back into the shared ArbitrageSymbol object. Symbol and
 * account changes and remove clicks are also raised as events for the owner, while commission and
 * selection changes are stored silently.
 */
using System;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ViewControllerParts
{
    internal class ArbitrageSymbolViewController
        : TemplateViewController
    {
        /// <summary>
        /// The model object passed in is held by reference, so every edit here mutates the caller's
        /// instance.
        /// </summary>
        private TradingPlatform.BusinessLayer.Utils.ArbitrageSymbol arbitrageSymbol;
        public TradingPlatform.BusinessLayer.Utils.ArbitrageSymbol ArbitrageSymbol
        {
            get
            {
                return arbitrageSymbol;
            }
            private set
            {
                arbitrageSymbol = value;
            }
        }
        /// <summary>
        /// Each event passes this row so the owner can tell which entry fired.
        /// </summary>
        public event System.Action<ArbitrageSymbolViewController> RemoveClicked;
        public event System.Action<ArbitrageSymbolViewController> SymbolChanged;
        public event System.Action<ArbitrageSymbolViewController> AccountChanged;
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.SymbolLookupViewController symbolLookup;
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.AccountLookupViewController accountLookup;
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController selectedCheckBox;
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.NumericViewController commissionNumeric;
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController removeButton;
        /// <summary>
        /// The children are only constructed here; their markup and initialization wait until
        /// Initialize runs.
        /// </summary>
        public ArbitrageSymbolViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.Utils.ArbitrageSymbol arbitrageSymbol, string parentId = null
            )
            : base(bindedObject, g.qf.냞낯(), parentId)
        {
            ArbitrageSymbol = arbitrageSymbol;

            symbolLookup = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.SymbolLookupViewController(bindedObject, ElementId + g.qf.냞낪());
            accountLookup = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.AccountLookupViewController(bindedObject, ElementId + g.qf.냞낱());
            selectedCheckBox = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController(bindedObject, ElementId + g.qf.냞냓());
            commissionNumeric = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.NumericViewController(bindedObject, ElementId + g.qf.냞냷());
            removeButton = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController(bindedObject, ElementId + g.qf.너냠());
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // All three templates go in at AfterBegin, so each lands before the previous one. The
            // final order is the checkbox, then the symbol lookup, then the account lookup.
            BindedObject.InsertTemplate(g.qf.냞냌(), string.Concat(ElementId, g.qf.냞낱()), ElementId, HtmlInsertPosition.AfterBegin);
            BindedObject.InsertTemplate(g.qf.냞냊(), string.Concat(ElementId, g.qf.냞낪()), ElementId, HtmlInsertPosition.AfterBegin);
            BindedObject.InsertTemplate(g.qf.냞냛(), string.Concat(ElementId, g.qf.냞냓()), ElementId, HtmlInsertPosition.AfterBegin);

            symbolLookup?.Initialize();
            accountLookup?.Initialize();
            selectedCheckBox?.Initialize();
            commissionNumeric?.Initialize();
            removeButton?.Initialize();

            // Commission is limited to 0 to 100 with two decimals and steps of 0.01, set after the
            // numeric control is initialized.
            commissionNumeric.Minimum = 0;
            commissionNumeric.Maximum = 100;
            commissionNumeric.DecimalPlaces = 2;
            commissionNumeric.Increment = 0.01m;
        }

        /// <summary>
        /// An entry with no symbol chosen fails validation with its own message before the base
        /// checks run.
        /// </summary>
        public override TradingPlatform.BusinessLayer.ValidateResult IsValid()
        {
            if (ArbitrageSymbol.Symbol == null)
            {
                return TradingPlatform.BusinessLayer.ValidateResult.NotValid(g.qf.냞낧());
            }
            return base.IsValid();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // The model stores commission as double, while the numeric control works in decimal.
            commissionNumeric.Value = (decimal)ArbitrageSymbol.Commission;
            symbolLookup.SelectedSymbol = ArbitrageSymbol.Symbol;
            accountLookup.SelectedAccount = ArbitrageSymbol.Account;
            selectedCheckBox.Checked = ArbitrageSymbol.IsSelected;

            // Values are assigned before each child's Populate, so the children render with the
            // model's current state.
            symbolLookup?.Populate();
            selectedCheckBox?.Populate();
            accountLookup?.Populate();
            commissionNumeric?.Populate();
            removeButton?.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            removeButton.Click += OnRemoveButtonClick;
            symbolLookup.ValueChanged += OnSymbolChanged;
            accountLookup.ValueChanged += OnAccountChanged;
            commissionNumeric.ValueChanged += OnCommissionChanged;
            selectedCheckBox.ValueChanged += OnSelectedChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            removeButton.Click -= OnRemoveButtonClick;
            symbolLookup.ValueChanged -= OnSymbolChanged;
            accountLookup.ValueChanged -= OnAccountChanged;
            commissionNumeric.ValueChanged -= OnCommissionChanged;
            selectedCheckBox.ValueChanged -= OnSelectedChanged;
        }

        /// <summary>
        /// After the base teardown the row element itself is removed from the page, then each child
        /// controller is disposed.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement, null);

            symbolLookup?.Dispose();
            accountLookup?.Dispose();
            selectedCheckBox?.Dispose();
            commissionNumeric?.Dispose();
            removeButton?.Dispose();
        }

        private void OnRemoveButtonClick(object sender, System.EventArgs e)
        {
            RemoveClicked?.Invoke(this);
        }

        private void OnAccountChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender)
        {
            ArbitrageSymbol.Account = accountLookup.SelectedAccount;
            AccountChanged?.Invoke(this);
        }

        private void OnSymbolChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender)
        {
            ArbitrageSymbol.Symbol = symbolLookup.SelectedSymbol;
            SymbolChanged?.Invoke(this);
        }

        /// <summary>
        /// Commission edits convert back to double and raise no event of their own.
        /// </summary>
        private void OnCommissionChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender)
        {
            ArbitrageSymbol.Commission = (double)commissionNumeric.Value;
        }

        private void OnSelectedChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender)
        {
            ArbitrageSymbol.IsSelected = selectedCheckBox.Checked;
        }
    }
}
