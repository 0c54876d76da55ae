/*
 * One editable row of a P&L alert list. It wraps a PnlAlertItem and drives five child controls: an
 * enable checkbox, a symbol lookup, a raise/lower switcher, a numeric target box and a remove
 * button. The item's TargetValue carries the direction in its sign, and the numeric box shows only
 * its magnitude. The constructor builds the children, OnInitialize loads them from the item, and
 * SubscribeEvents wires their changes back into the item. Each edit writes the item and raises
 * ValueChanged for the owning list. The button raises RemoveRequested so that the owner can drop
 * and dispose the row.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.Utils;

    partial class AlertsControlPnlViewController : TemplateViewController
    {
        private const string AlertItemModelId = "alertItem";

        /// <summary>
        /// The setter is private, so the item is fixed at construction and then edited in place by
        /// the handlers below. The owning list reads it to build the setting value.
        /// </summary>
        public PnlAlertItem AlertItem { get => this.alertItem; private set => this.alertItem = value; }

        /// <summary>
        /// The values double as sign multipliers in UpdateTargetValue, and they are stored as the
        /// switcher item values.
        /// </summary>
        private enum IndicationOfChange {
            Raising = 1,
            Lowering = -1
        }
        
        private PnlAlertItem alertItem;
        private IndicationOfChange indicationOfChange;

        private readonly CheckBoxViewController checkBoxViewController;
        private readonly SymbolLookupViewController symbolLookupViewController;
        private readonly NumericViewController numericViewController;
        private readonly ButtonViewController buttonViewController;
        private readonly RadioButtonSwitcherViewController radioButtonSwitcherViewController;

        public event Action<AlertsControlPnlViewController> RemoveRequested;

        public AlertsControlPnlViewController(IHtmlBindable bindedObject, PnlAlertItem alertItem, string parentId = null)
            : base(bindedObject, GetTemplateId(nameof(AlertsControlPnlViewController)), parentId)
        {
            this.AlertItem                   = alertItem;
            this.checkBoxViewController      = new(bindedObject, this.ElementId + CheckBoxId);
            this.symbolLookupViewController  = new(bindedObject, this.ElementId + SymbolLookupId);
            this.radioButtonSwitcherViewController = new(bindedObject, this.ElementId + RadioButtonSwitcherId);
            this.numericViewController       = new(bindedObject, this.ElementId + NumericId);
            this.buttonViewController        = new(bindedObject, this.ElementId + OpenChart);
            // The direction comes from the sign of the stored target, and zero counts as Raising.
            // For example, a target of -25 selects Lowering and the box later shows 25.
            this.indicationOfChange          = this.AlertItem.TargetValue >= 0 ? IndicationOfChange.Raising : IndicationOfChange.Lowering;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.checkBoxViewController        ?.Initialize();
            this.symbolLookupViewController    ?.Initialize();
            this.numericViewController         ?.Initialize();
            this.buttonViewController          ?.Initialize();
            this.radioButtonSwitcherViewController ?.Initialize();
            // Each item's Value is the enum's int, which lets
            // OnRadioButtonSwitcherViewControllerValueChanged cast the selection straight back to
            // IndicationOfChange.
            this.radioButtonSwitcherViewController.Items =
            [
                new SelectItem("Raise to", (int)IndicationOfChange.Raising),
                new SelectItem("Lower to", (int)IndicationOfChange.Lowering),
            ];

            // Selects the option whose value matches the direction computed in the constructor.
            this.radioButtonSwitcherViewController.SelectedItem = this.radioButtonSwitcherViewController.Items.FirstOrDefault(this.EqualityComparer);
            this.checkBoxViewController.Checked                 = this.AlertItem.IsChecked;
            if (this.AlertItem.Symbol != null)
            {
                // A symbol in the Fake state is swapped for the one Core resolves from its
                // creation info, and the item keeps the resolved symbol.
                if (this.AlertItem.Symbol.State==BusinessObjectState.Fake)
                {
                   this.AlertItem.Symbol = Core.Instance.GetSymbol(this.AlertItem.Symbol.CreateInfo());
                }
                this.symbolLookupViewController.SelectedSymbol = this.AlertItem.Symbol;
            }

            this.numericViewController.Increment         = (decimal)this.AlertItem.Increment;
            // The minimum equals one step, so the smallest target the box allows is one increment,
            // such as 0.01 for a step of 0.01.
            this.numericViewController.Minimum           = (decimal)this.AlertItem.Increment;
            this.numericViewController.DecimalPlaces     = this.AlertItem.Precision;
            // Only the magnitude is shown, because the sign is held by the switcher.
            this.numericViewController.Value             = (decimal)Math.Abs(this.AlertItem.TargetValue);
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkBoxViewController       ?.Populate();
            this.symbolLookupViewController   ?.Populate();
            this.radioButtonSwitcherViewController?.Populate();
            this.numericViewController        ?.Populate();
            this.buttonViewController         ?.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.checkBoxViewController      .ValueChanged += this.OnCheckBoxViewControllerValueChanged;
            this.symbolLookupViewController  .ValueChanged += this.OnSymbolLookupViewControllerValueChanged;
            this.radioButtonSwitcherViewController.ValueChanged += this.OnRadioButtonSwitcherViewControllerValueChanged;
            this.numericViewController       .ValueChanged += this.OnNumericViewControllerValueChanged;
            this.buttonViewController        .Click        += this.IsClosePriceButtonValueChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.checkBoxViewController      .ValueChanged -= this.OnCheckBoxViewControllerValueChanged;
            this.symbolLookupViewController  .ValueChanged -= this.OnSymbolLookupViewControllerValueChanged;
            this.radioButtonSwitcherViewController.ValueChanged -= this.OnRadioButtonSwitcherViewControllerValueChanged;
            this.numericViewController       .ValueChanged -= this.OnNumericViewControllerValueChanged;
            this.buttonViewController        .Click        -= this.IsClosePriceButtonValueChanged;
        }

        public override void Dispose()
        {
            base.Dispose();
            this.checkBoxViewController       ?.Dispose();
            this.symbolLookupViewController   ?.Dispose();
            this.numericViewController        ?.Dispose();
            this.buttonViewController         ?.Dispose();
            // Also removes the row's element from the page, so a disposed row leaves no markup
            // behind.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement);
        }

        /// <summary>
        /// The button does not remove anything itself. It only asks the owner through
        /// RemoveRequested.
        /// </summary>
        private void IsClosePriceButtonValueChanged(object sender, EventArgs e)
        {
            this.RemoveRequested?.Invoke(this);
        }

        private void OnRadioButtonSwitcherViewControllerValueChanged(ViewController sender)
        {
            // The handler ignores an empty selection or a non-int value and leaves the target
            // unchanged.
            if (this.radioButtonSwitcherViewController.SelectedItem?.Value is not int value)
                return;

            // The target is recomputed because switching direction flips its sign while the
            // magnitude stays the same.
            this.indicationOfChange = (IndicationOfChange) value;
            this.UpdateTargetValue();
            this.OnValueChanged(this);
        }

        private void OnNumericViewControllerValueChanged(ViewController sender)
        {
            this.UpdateTargetValue();
            this.OnValueChanged(this);
        }

        private void OnSymbolLookupViewControllerValueChanged(ViewController sender)
        {
            this.AlertItem.Symbol = this.symbolLookupViewController.SelectedSymbol;
            // When the symbol has a quoting currency, its minimum change and precision become the
            // step and the decimal places of both the item and the numeric box. Otherwise the
            // previous settings stay, and ValueChanged is still raised.
            if (this.AlertItem.Symbol?.QuotingCurrency != null)
            {
                this.AlertItem.Increment     = this.AlertItem.Symbol.QuotingCurrency.MinimumChange;
                this.AlertItem.Precision     = this.AlertItem.Symbol.QuotingCurrency.Precision;
                this.numericViewController.Increment     = (decimal)this.AlertItem.Increment;
                this.numericViewController.Minimum       = (decimal)this.AlertItem.Increment;
                this.numericViewController.DecimalPlaces = this.AlertItem.Precision;
            }
            this.OnValueChanged(this);
        }

        private void OnCheckBoxViewControllerValueChanged(ViewController sender)
        {
            this.AlertItem.IsChecked = this.checkBoxViewController.Checked;
            this.OnValueChanged(this);
        }

        private void UpdateTargetValue()
        {
            // The box's magnitude is multiplied by the direction sign. For example, 1.5 with
            // Lowering stores -1.5.
            this.AlertItem.TargetValue =  (double)this.numericViewController.Value * (int)this.indicationOfChange;
        }
        
        /// <summary>
        /// Sets the checkbox from outside with SuspendEventsEnabled raised only for the assignment.
        /// AlertItem.IsChecked is not written here.
        /// </summary>
        internal void Check(bool alertItemIsChecked)
        {
            this.SuspendEventsEnabled = true;
            this.checkBoxViewController.Checked = alertItemIsChecked;
            this.SuspendEventsEnabled = false;
        }

        /// <summary>
        /// This is the predicate for FirstOrDefault. It compares each option's value with the
        /// current direction as an int.
        /// </summary>
        private bool EqualityComparer(SelectItem x)
        {
            return x.Value.Equals((int)this.indicationOfChange);
        }
    }
}
