using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>
    /// Edits one TimeInTradeItem row through five child controls and writes every user change
    /// straight back into that item.
    /// </summary>
    partial class TimeInTradeItemViewController : TemplateViewController
    {
        #region Fields

        private const string CLICK_KEY = "timeInTradeItem";

        /// <summary>
        /// Raised when the button is clicked
        /// </summary>
        public event Action<TimeInTradeItemViewController> Clicked;

        /// <summary>
        /// Checkbox View Controller
        /// </summary>
        private readonly CheckBoxViewController checkBoxViewController;

        /// <summary>
        /// Symbol lookup view controller
        /// </summary>
        private readonly SymbolLookupViewController symbolLookupViewController;

        /// <summary>
        /// Numeric view controller
        /// </summary>
        private readonly NumericViewController numericViewController;

        /// <summary>
        /// DropDown view controller
        /// </summary>
        private readonly DropDownViewController dropDownViewController;

        /// <summary>
        /// Button view controller
        /// </summary>
        private readonly ButtonViewController buttonViewController;

        /// <summary>
        /// TimeInTradeItem control data
        /// </summary>
        private TimeInTradeItem timeInTradeItem;

        #endregion Fields

        #region Properties

        /// <summary>
        /// TimeInTradeItem control data
        /// </summary>
        public TimeInTradeItem TimeInTradeItem { get => timeInTradeItem; private set => timeInTradeItem = value; }

        #endregion Properties

        #region Ctors

        /// <summary>
        /// Initializes a new instance of <see cref="TimeInTradeItemViewController"/> class.
        /// </summary>
        /// <param name="bindedObject">A bindable object to this view controller</param>
        /// <param name="timeInTradeItem">A data associated with this controller</param>
        /// <param name="parentId">Parent html id</param>
        public TimeInTradeItemViewController(IHtmlBindable bindedObject, TimeInTradeItem timeInTradeItem, string parentId = null) : base(bindedObject, g.qf.냞넎(), parentId)
        {
            // The item must not be null, since OnInitialize and every change handler read it
            // without a check.
            TimeInTradeItem = timeInTradeItem;

            // Each child id is this row's ElementId plus a suffix, so two rows never share child
            // element ids.
            this.checkBoxViewController = new CheckBoxViewController(bindedObject, ElementId + g.qf.너넆());
            this.symbolLookupViewController = new SymbolLookupViewController(bindedObject, ElementId + g.qf.냶냊());
            this.numericViewController = new NumericViewController(bindedObject, ElementId + g.qf.냞냤());
            this.dropDownViewController = new DropDownViewController(bindedObject, ElementId + g.qf.냞낣());
            this.buttonViewController = new ButtonViewController(bindedObject, ElementId + g.qf.너냠());
        }

        #endregion Ctors

        #region Interherit

        /// <summary>
        /// Override this method to build Html elements of view controller
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.checkBoxViewController?.Initialize();
            // The checkbox is initialized before its state is set from the item. The
            // null-conditional on the line above does not protect this line, because the field is
            // always assigned in the constructor.
            this.checkBoxViewController.Checked = this.TimeInTradeItem.IsChecked;

            this.symbolLookupViewController?.Initialize();

            if (this.TimeInTradeItem.Symbol != null)
            {
                // A symbol whose state is Deleted is looked up again in Core from its create info,
                // and the item is repointed to the result before the lookup shows it.
                if (this.TimeInTradeItem.Symbol.State == BusinessObjectState.Deleted)
                    this.TimeInTradeItem.Symbol = Core.Instance.GetSymbol(this.TimeInTradeItem.Symbol.CreateInfo());

                this.symbolLookupViewController.SelectedSymbol = this.TimeInTradeItem.Symbol;
            }

            this.dropDownViewController?.Initialize();
            // The combo values are the TimeInTradePlDirection enum cast to int. The change handler
            // casts them back, so each item must carry an int value.
            this.dropDownViewController.Items = new List<ComboItem>()
            {
                new ComboItem(g.qf.냞냡(), (int)TimeInTradePlDirection.All),
                new ComboItem(g.qf.납냺(), (int)TimeInTradePlDirection.Win),
                new ComboItem(g.qf.납낳(), (int)TimeInTradePlDirection.Loose)
            };
            // The stored direction is selected only after Items is assigned, so the value it names
            // exists in the list.
            this.dropDownViewController.SetValue((int)this.TimeInTradeItem.PLDirection);

            this.numericViewController?.Initialize();
            this.numericViewController.Value = this.TimeInTradeItem.TimeInSeconds;
            this.numericViewController.Increment = decimal.One;
            // The time is whole seconds of at least one: the step is 1, the minimum is 1 and there
            // are no decimal places. A value of 0 or below is therefore never offered.
            this.numericViewController.Minimum = decimal.One;
            this.numericViewController.DecimalPlaces = 0;

            this.buttonViewController?.Initialize();
        }

        /// <summary>
        /// Override this method to populate Html element properties
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkBoxViewController?.Populate();
            this.symbolLookupViewController?.Populate();
            this.numericViewController?.Populate();
            this.dropDownViewController?.Populate();
            this.buttonViewController?.Populate();
        }

        /// <summary>
        /// Override this method to subscribe events for Html elements
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.checkBoxViewController.ValueChanged += this.CheckBoxViewController_ValueChanged;
            this.symbolLookupViewController.ValueChanged += this.SymbolLookupViewController_ValueChanged;
            this.dropDownViewController.ValueChanged += this.DropDownViewController_ValueChanged;
            this.numericViewController.ValueChanged += this.NumericViewController_ValueChanged;
            this.buttonViewController.Click += this.ButtonViewController_Click;
        }

        /// <summary>
        /// Override this method to unsubscribe events for Html elements
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.checkBoxViewController.ValueChanged -= this.CheckBoxViewController_ValueChanged;
            this.symbolLookupViewController.ValueChanged -= this.SymbolLookupViewController_ValueChanged;
            this.dropDownViewController.ValueChanged -= this.DropDownViewController_ValueChanged;
            this.numericViewController.ValueChanged -= this.NumericViewController_ValueChanged;
            this.buttonViewController.Click -= this.ButtonViewController_Click;
        }

        public override void Dispose()
        {
            base.Dispose();
            this.checkBoxViewController?.Dispose();
            this.symbolLookupViewController?.Dispose();
            this.numericViewController?.Dispose();
            this.buttonViewController?.Dispose();
            this.dropDownViewController?.Dispose();
            // The row's own HTML element is removed after the children are disposed, so the row
            // disappears from the page as well.
            BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveElement);
        }

        #endregion Interherit

        #region Helpers

        /// <summary>
        /// Called when <see cref="DropDownViewController"/> value was changed
        /// </summary>
        /// <param name="sender">Who called this method</param>
        private void DropDownViewController_ValueChanged(ViewController sender)
        {
            // The handler does nothing unless the selected item's value is a boxed int, which
            // includes the case where nothing is selected.
            if (this.dropDownViewController.SelectedItem?.Value is int selectedValue)
            {
                var selectedPlDirection = (TimeInTradePlDirection)selectedValue;

                // Re-selecting the current direction changes nothing and does not mark the timer
                // for reset.
                if (selectedPlDirection != this.TimeInTradeItem.PLDirection)
                {
                    this.TimeInTradeItem.PLDirection = (TimeInTradePlDirection)selectedValue;
                    // A change of direction, symbol or seconds sets NeedTimeResetToNow. Toggling
                    // the checkbox does not set it.
                    this.TimeInTradeItem.NeedTimeResetToNow = true;
                    OnValueChanged(this);
                }
            }
        }

        /// <summary>
        /// Called when <see cref="ButtonViewController"/> was clicked
        /// </summary>
        /// <param name="sender">Who called this method</param>
        /// <param name="e">Event args</param>
        private void ButtonViewController_Click(object sender, EventArgs e)
        {
            // The row itself is passed to subscribers so one handler can tell which row's button
            // was pressed.
            this.Clicked?.Invoke(this);
        }

        /// <summary>
        /// Called when <see cref="NumericViewController"/> value was changed
        /// </summary>
        /// <param name="sender">Who called this method</param>
        private void NumericViewController_ValueChanged(ViewController sender)
        {
            // The cast to int drops any fraction. With DecimalPlaces at 0 the value is already
            // whole.
            var time = (int)this.numericViewController.Value;

            if (TimeInTradeItem.TimeInSeconds != time)
            {
                TimeInTradeItem.NeedTimeResetToNow = true;
                TimeInTradeItem.TimeInSeconds = time;
                OnValueChanged(this);
            }
        }

        /// <summary>
        /// Called when <see cref="SymbolLookupViewController"/> value was changed
        /// </summary>
        /// <param name="sender">Who called this method</param>
        private void SymbolLookupViewController_ValueChanged(ViewController sender)
        {
            // This compares references, so only a different symbol object counts as a change.
            if (this.symbolLookupViewController.SelectedSymbol != this.TimeInTradeItem.Symbol)
            {
                this.TimeInTradeItem.NeedTimeResetToNow = true;
                this.TimeInTradeItem.Symbol = this.symbolLookupViewController.SelectedSymbol;
                OnValueChanged(this);
            }
        }

        /// <summary>
        /// Called when <see cref="CheckBoxViewController"/> value was changed
        /// </summary>
        /// <param name="sender">Who called this method</param>
        private void CheckBoxViewController_ValueChanged(ViewController sender)
        {
            // The checkbox always raises OnValueChanged, even if the value has not changed, and it
            // leaves the reset flag alone.
            this.TimeInTradeItem.IsChecked = this.checkBoxViewController.Checked;
            OnValueChanged(this);
        }

        /// <summary>
        /// The checkbox is set while events are suspended, so the item's IsChecked is not written
        /// and no change is reported. The item and the box can differ after this call.
        /// </summary>
        internal void SetHiddenSelected(bool selected)
        {
            SuspendEventsEnabled = true;
            checkBoxViewController.Checked = selected;
            SuspendEventsEnabled = false;
        }

        #endregion Helpers
    }
}
