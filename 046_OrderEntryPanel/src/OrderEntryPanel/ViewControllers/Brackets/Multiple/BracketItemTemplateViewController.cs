/*
 * Drives one editable bracket row made of a price field, a quantity field, a trailing checkbox and
 * a remove button. The owner calls Initialize, then Populate with the measurement mode, an
 * optional saved bracket, the symbol and the order's total quantity. OnPopulate then fills the
 * fields from the bracket or from defaults. The quantity field is rescaled between absolute lots
 * and percent of the total whenever the measurement mode changes, and Result reads the fields back
 * into a new Bracket. Quantity edits raise QuantityChanged, and the remove button deletes the
 * row's HTML and raises Remove.
 */
namespace OrderEntryPanel.ViewControllers.Brackets.Multiple
{
    using System;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal sealed class BracketItemTemplateViewController : TemplateViewController
    {
        /// <summary>
        /// Added to the row's own element while IsLeftOver is true and removed when it becomes
        /// false.
        /// </summary>
        private const string CLASS_LEFTOVER = "leftoverItem";

        private readonly TradingNumericViewController priceNumeric;
        private readonly TradingNumericViewController qtyNumeric;
        private readonly ButtonViewController trailingViewController;
        private readonly ButtonViewController removeButtonViewController;

        /// <summary>
        /// Copied in by Populate; PopulateQuantityNumeric reads the mode, symbol and total quantity
        /// from these fields to set limits and convert the shown value.
        /// </summary>
        private QuantityMeasurement quantityMeasurement;
        private bool isLeftOver;
        /// <summary>
        /// Saved bracket to show; when null, OnPopulate fills the row with defaults instead.
        /// </summary>
        private Bracket bracket;
        private Symbol symbol;
        private double quantity;

        public event Action QuantityChanged;
        public event Action<BracketItemTemplateViewController> Remove;

        /// <summary>
        /// Each child id is the row's ElementId plus a suffix, so the controls of several rows in
        /// the same container do not collide.
        /// </summary>
        public BracketItemTemplateViewController(IHtmlBindable bindedObject, string parentId) : base(bindedObject, "bracket_item", parentId)
        {
            this.priceNumeric = new TradingNumericViewController(bindedObject, this.ElementId + ":price");
            this.qtyNumeric = new TradingNumericViewController(bindedObject, this.ElementId + ":quantity");
            this.trailingViewController = new ButtonViewController(bindedObject, this.ElementId + ":trailing");
            this.removeButtonViewController = new ButtonViewController(bindedObject, this.ElementId + ":remove");
        }

        public Bracket Result
        {
            get
            {
                // Builds a new Bracket on every read by converting the decimal field values back
                // to double; the bracket passed to Populate is not changed.
                return new Bracket
                {
                    Price = (double)this.priceNumeric.Value,
                    Qty = (double)this.qtyNumeric.Value,
                    Trailing = this.trailingViewController.Checked
                };
            }
        }

        public QuantityMeasurement QuantityMeasurement
        {
            get
            {
                return this.quantityMeasurement;
            }

            set
            {
                // Setting the same mode returns early, so a repeated set does not rescale the
                // quantity a second time.
                if (this.quantityMeasurement == value)
                {
                    return;
                }

                this.quantityMeasurement = value;
                // Converts the shown quantity to the new mode; for example, 50 percent of a total
                // of 10 becomes 5 lots.
                this.PopulateQuantityNumeric();
            }
        }

        public bool IsLeftOver
        {
            get
            {
                return this.isLeftOver;
            }
            set
            {
                if (this.isLeftOver == value)
                {
                    return;
                }

                this.isLeftOver = value;
                // The class toggle is the only visible effect here; the owner decides which row is
                // leftover and how its quantity is computed.
                if (this.isLeftOver)
                {
                    this.AddClass(CLASS_LEFTOVER, this.ElementId);
                }
                else
                {
                    this.RemoveClass(CLASS_LEFTOVER, this.ElementId);
                }
            }
        }

        /// <summary>
        /// New rows are appended after the rows already in the parent container.
        /// </summary>
        protected override HtmlInsertPosition HtmlInsertPosition => HtmlInsertPosition.ToEnd;

        internal void Populate(QuantityMeasurement measurement, Bracket item, Symbol symbol, double quantity)
        {
            // Assigns the field rather than the property, so no rescaling runs before the symbol
            // and quantity are stored; OnPopulate runs it afterwards.
            this.quantityMeasurement = measurement;
            this.bracket = item;
            this.symbol = symbol;
            this.quantity = quantity;
            this.Populate();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.priceNumeric.Initialize();

            this.qtyNumeric.Initialize();
            this.qtyNumeric.ValueChanged += this.QtyNumericOnValueChanged;

            this.trailingViewController.Initialize();
            this.trailingViewController.Behavior = ButtonViewControllerBehavior.CheckBox;

            this.removeButtonViewController.Initialize();
            this.removeButtonViewController.Click += this.RemoveButtonViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.priceNumeric.Populate();
            this.qtyNumeric.Populate();
            this.trailingViewController.Populate();
            this.removeButtonViewController.Populate();

            // Limits and conversion run before saved values are written, so a saved bracket's Qty
            // replaces the converted value.
            this.PopulateQuantityNumeric();
            if (this.bracket != null)
            {
                this.priceNumeric.Value = (decimal)this.bracket.Price;
                this.qtyNumeric.Value = (decimal)this.bracket.Qty;
                this.trailingViewController.Checked = this.bracket.Trailing;
            }
            else
            {
                // A new row starts with price 1, and its quantity keeps whatever
                // PopulateQuantityNumeric left in the field.
                this.priceNumeric.Value = 1;
            }
        }

        protected override void UpdateEnability()
        {
            this.priceNumeric.Enabled = this.Enabled;
            this.qtyNumeric.Enabled = this.Enabled;
            this.trailingViewController.Enabled = this.Enabled;
            this.removeButtonViewController.Enabled = this.Enabled;
        }

        private void PopulateQuantityNumeric()
        {
            decimal value;

            if (this.QuantityMeasurement == QuantityMeasurement.Quantity)
            {
                // Treats the current field value as a percent of the total; a total of 10 with 30
                // in the field gives 3.
                value = (decimal)this.quantity * this.qtyNumeric.Value / 100;
                if (this.symbol != null)
                {
                    // Lot limits and step come from the symbol, the decimal places follow the
                    // precision of LotStep, and the value is raised to MinLot when it is smaller.
                    this.qtyNumeric.Minimum = (decimal)this.symbol.MinLot;
                    this.qtyNumeric.Maximum = (decimal)this.symbol.MaxLot;
                    this.qtyNumeric.Increment = (decimal)this.symbol.LotStep;
                    this.qtyNumeric.DecimalPlaces = CoreMath.GetValuePrecision((decimal)this.symbol.LotStep);
                    this.qtyNumeric.Value = Math.Max((decimal)this.symbol.MinLot, value);
                }
                else
                {
                    // Without a symbol only the minimum is set, and the value is raised to it when smaller.
                    this.qtyNumeric.Minimum = 1;
                    this.qtyNumeric.Value = Math.Max(this.qtyNumeric.Minimum, value);
                }
            }
            else
            {
                // Turns the current absolute value into a percent of the total; 2.5 of a total of
                // 10 gives 25.
                var percent = this.qtyNumeric.Value / (decimal)this.quantity * 100;

                this.qtyNumeric.Minimum = 0.01M;
                this.qtyNumeric.Maximum = 100;
                this.qtyNumeric.Increment = 0.01M;
                this.qtyNumeric.DecimalPlaces = 2;
                // A zero percent is replaced by 1; any other value is raised to at least 0.01.
                this.qtyNumeric.Value = percent == 0 ? 1 : Math.Max(this.qtyNumeric.Minimum, percent);
            }
        }

        private void QtyNumericOnValueChanged(ViewController viewController)
        {
            this.QuantityChanged?.Invoke();
        }

        private void RemoveButtonViewController_Click(object sender, EventArgs e)
        {
            // The row's HTML is removed first, then Remove lets the owner drop and dispose this
            // controller.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement, string.Empty);
            this.Remove?.Invoke(this);
        }
    }
}
