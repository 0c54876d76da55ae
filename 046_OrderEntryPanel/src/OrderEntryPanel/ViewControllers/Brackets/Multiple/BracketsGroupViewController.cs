/*
 * Manages a group of bracket rows of one close-order type, with an enable checkbox, a button
 * toggling quantity between lots and percent, an add button, labels and a list of row controllers.
 * Populate takes the saved container, symbol and total quantity, checks whether trailing is
 * allowed and rebuilds the rows from the container. Adding, removing or editing a row re-runs
 * Validate, which updates the headers, the empty-state text, the warning, the count in the name
 * and IsValid. The first row created becomes the leftover row, and Result puts it last and, in
 * percent mode, gives it the share of 100 left by the others.
 */
namespace OrderEntryPanel.ViewControllers.Brackets.Multiple
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.BusinessLayer.Utils;

    public class BracketsGroupViewController : ViewController
    {
        /// <summary>
        /// Added to the group element when the rules manager does not allow trailing for this
        /// bracket type, and removed when it does.
        /// </summary>
        private const string CLASS_NO_TRAILING = "noTrailing";
        private const string CLASS_WARNING = "warning";
        private const string CLASS_NUMERIC_VALUE = "numericValue";
        private const string CLASS_PERCENT_VALUE = "percentValue";

        private readonly CloseOrderType bracketsType;
        private readonly string name;

        private readonly string bracketItemsContainerId;
        private readonly string quantityMeasurementButtonIconId;

        private readonly CheckBoxViewController enableCheckBox;
        private readonly LabelViewController nameLabel;
        private readonly ButtonViewController quantityMeasurementButton;
        private readonly ButtonViewController addButton;
        private readonly LabelViewController quantityLabel;
        private readonly LabelViewController warningLabel;
        /// <summary>
        /// Rows in creation order; index 0 holds the leftover row, because the first row added gets
        /// that flag and a removed leftover hands it to the new first row.
        /// </summary>
        private readonly List<BracketItemTemplateViewController> bracketItems;

        private BracketsContainer bracketsContainer;
        private Symbol symbol;
        private double quantity;
        /// <summary>
        /// Changed only through the IsValid setter, which raises IsValidChanged only when the value
        /// actually changes.
        /// </summary>
        private bool isValid;

        public BracketsGroupViewController(IHtmlBindable bindedObject, CloseOrderType bracketsType, string name,
            string elementId) : base(bindedObject, elementId)
        {
            this.bracketsType = bracketsType;
            this.name = name;

            // Element ids of the rows container and of the mode button's icon, both derived from
            // this group's ElementId.
            this.bracketItemsContainerId = this.ElementId + ":bracket_items";
            this.quantityMeasurementButtonIconId = this.ElementId + ":quantityMeasurement:button:icon";
            this.bracketItems = new List<BracketItemTemplateViewController>();

            this.enableCheckBox = new CheckBoxViewController(bindedObject, this.ElementId + ":enable");
            this.nameLabel = new LabelViewController(bindedObject, this.ElementId + ":label");
            this.quantityMeasurementButton = new ButtonViewController(bindedObject, this.ElementId + ":quantityMeasurement");
            this.addButton = new ButtonViewController(bindedObject, this.ElementId + ":add");
            this.quantityLabel = new LabelViewController(bindedObject, this.ElementId + ":quantityLabel");
            this.warningLabel = new LabelViewController(bindedObject, this.ElementId + ":warningLabel");
        }

        /// <summary>
        /// Raised by the IsValid setter whenever the validity flag changes, so a listener can react
        /// to every switch between valid and invalid.
        /// </summary>
        public event Action IsValidChanged;

        public bool IsValid
        {
            get
            {
                return this.isValid;
            }
            private set
            {
                if (this.isValid == value)
                {
                    return;
                }

                this.isValid = value;
                this.IsValidChanged?.Invoke();
            }
        }

        public BracketsContainer Result
        {
            get
            {
                // Non-leftover rows are reversed because OnPopulate builds rows from the end of
                // ItemsList. For ItemsList [A, B, C], rows are created as C (leftover), B, A; this
                // gives [A, B], then C is appended, restoring [A, B, C].
                var resultBracketItems = this.bracketItems
                    .Where(i => !i.IsLeftOver)
                    .Reverse()
                    .Select(i => i.Result)
                    .ToList();
                var leftOverBracketItem = this.bracketItems
                        .FirstOrDefault(i => i.IsLeftOver)
                        ?.Result;

                if (leftOverBracketItem != null)
                {
                    if (this.QuantityMeasurement == QuantityMeasurement.Percentage)
                    {
                        // In percent mode the leftover takes the remainder: other rows at 30 and
                        // 20 give it 50, and with no other rows it gets 100. In lots mode its own
                        // field value is kept.
                        leftOverBracketItem.Qty = resultBracketItems.Any()
                            ? 100 - resultBracketItems.Sum(b => b.Qty)
                            : 100;
                    }
                    resultBracketItems.Add(leftOverBracketItem);
                }

                return new BracketsContainer
                {
                    Enabled = this.enableCheckBox.Checked,
                    QuantityMeasurement = this.QuantityMeasurement,
                    ItemsList = resultBracketItems
                };
            }
        }

        /// <summary>
        /// Backed by bracketsContainer, so Populate must store the container before this is read or
        /// written. The setter does not compare values: it always redraws the icon, tooltip and
        /// label and pushes the mode to every row.
        /// </summary>
        private QuantityMeasurement QuantityMeasurement
        {
            get
            {
                return this.bracketsContainer.QuantityMeasurement;
            }
            set
            {
                this.bracketsContainer.QuantityMeasurement = value;

                // The icon and tooltip show the mode the button switches to: the percent icon
                // while in lots mode, and the numeric icon while in percent mode.
                this.BindedObject.UpdateHtml(this.quantityMeasurementButtonIconId, HtmlAction.ReplaceCssClass,
                    this.QuantityMeasurement == QuantityMeasurement.Quantity
                        ? CLASS_PERCENT_VALUE
                        : CLASS_NUMERIC_VALUE);
                this.BindedObject.UpdateHtml(this.quantityMeasurementButtonIconId, HtmlAction.SetToolTip,
                    this.QuantityMeasurement == QuantityMeasurement.Quantity
                        ? "Switch Quantity to percentage"
                        : "Switch Quantity to numeric");
                this.quantityLabel.Text = this.QuantityMeasurement == QuantityMeasurement.Quantity
                    ? "Quantity"
                    : "Quantity,%";
                // Each row rescales its quantity only if its own mode differs, because the row's
                // setter returns early on an equal value.
                foreach (var bracketItem in this.bracketItems)
                {
                    bracketItem.QuantityMeasurement = this.QuantityMeasurement;
                }
            }
        }

        internal void Populate(BracketsContainer container, Symbol symbol, double quantity)
        {
            this.bracketsContainer = container;
            // Set through the property so the icon, tooltip, label and any current rows follow the
            // saved mode before OnPopulate rebuilds the rows.
            this.QuantityMeasurement = container.QuantityMeasurement;

            this.symbol = symbol;
            this.quantity = quantity;

            // Uses the stop-loss rule name for StopLoss and the take-profit rule name for any
            // other type; only a Passed status counts as allowed.
            var trailingResult =
                Core.Instance.RulesManager.IsAllowed(this.bracketsType == CloseOrderType.StopLoss
                        ? "Allow SL Trailing"
                        : "Allow TP Trailing", this.symbol).Status ==
                TradingOperationStatus.Passed;

            this.BindedObject.UpdateHtml(this.ElementId, trailingResult ? HtmlAction.RemoveCssClass : HtmlAction.AddCssClass, CLASS_NO_TRAILING);

            this.Populate();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.enableCheckBox.Initialize();
            this.enableCheckBox.ValueChanged += this.EnableCheckBoxValueChanged;

            this.nameLabel.Initialize();

            this.quantityMeasurementButton.Initialize();
            this.quantityMeasurementButton.Click += this.QuantityMeasurementButtonOnClick;

            this.addButton.Initialize();
            this.addButton.Click += this.AddButtonClick;

            this.quantityLabel.Initialize();
            this.warningLabel.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.enableCheckBox.Populate();
            this.nameLabel.Populate();
            this.quantityMeasurementButton.Populate();
            this.addButton.Populate();
            this.quantityLabel.Populate();
            this.warningLabel.Populate();

            // Disposes the old rows and empties the rows container before rebuilding, so
            // populating twice does not duplicate rows.
            this.Clear();

            if (this.bracketsContainer != null)
            {
                this.enableCheckBox.Checked = this.bracketsContainer.Enabled;

                // Walks ItemsList backwards, so the last saved bracket is created first and
                // becomes the leftover row.
                for (var i = this.bracketsContainer.ItemsList.Count - 1; i >= 0; i--)
                {
                    this.AddBracketsController(this.bracketsContainer.ItemsList[i]);
                }
            }
            else
            {
                // Without a container the group starts enabled and has no rows.
                this.enableCheckBox.Checked = true;
            }

            // The mode and add buttons follow the checkbox here and again in
            // EnableCheckBoxValueChanged.
            this.quantityMeasurementButton.Enabled = this.enableCheckBox.Checked;
            this.addButton.Enabled = this.enableCheckBox.Checked;

            this.Validate();
        }

        public override void Dispose()
        {
            this.enableCheckBox.Dispose();
            this.nameLabel.Dispose();
            this.quantityMeasurementButton.Click -= this.QuantityMeasurementButtonOnClick;
            this.quantityMeasurementButton.Dispose();
            this.addButton.Click -= this.AddButtonClick;
            this.addButton.Dispose();
            this.quantityLabel.Dispose();
            this.warningLabel.Dispose();
            // Disposes the rows and unhooks their Remove handlers but leaves the rows container's
            // HTML as it is.
            this.Clear(false);

            base.Dispose();
        }

        private void Clear(bool clearHtml = true)
        {
            foreach (var controller in this.bracketItems)
            {
                controller.Remove -= this.Controller_Remove;
                controller.Dispose();
            }
            this.bracketItems.Clear();

            if (clearHtml)
            {
                this.BindedObject.UpdateHtml(this.bracketItemsContainerId, HtmlAction.SetInnerHtml, string.Empty);
            }
        }

        private void EnableCheckBoxValueChanged(ViewController viewController)
        {
            this.quantityMeasurementButton.Enabled = this.enableCheckBox.Checked;
            this.addButton.Enabled = this.enableCheckBox.Checked;

            // Each row passes its Enabled value to its four child controls through
            // UpdateEnability.
            foreach (var controller in this.bracketItems)
            {
                controller.Enabled = this.enableCheckBox.Checked;
            }
        }

        private void QuantityMeasurementButtonOnClick(object sender, EventArgs e)
        {
            // Toggles between the two modes; the setter then rescales every row's quantity and
            // updates the icon, tooltip and label.
            this.QuantityMeasurement = this.QuantityMeasurement == QuantityMeasurement.Quantity
                ? QuantityMeasurement.Percentage
                : QuantityMeasurement.Quantity;
        }

        private void AddButtonClick(object sender, EventArgs e)
        {
            // A new row gets no saved bracket, so it starts with default values; Validate then
            // updates the count and the checks.
            this.AddBracketsController(null);
            this.Validate();
        }

        private void AddBracketsController(Bracket bracket)
        {
            var controller = new BracketItemTemplateViewController(this.BindedObject, this.bracketItemsContainerId);
            controller.Initialize();
            // The row is initialized before it is populated and receives the group's current mode,
            // symbol and total quantity.
            controller.Populate(this.QuantityMeasurement, bracket, this.symbol, this.quantity);

            // Only a row created while the list is empty becomes leftover; every later row is
            // ordinary.
            if (!this.bracketItems.Any())
            {
                controller.IsLeftOver = true;
            }

            controller.QuantityChanged += this.ControllerOnQuantityChanged;
            controller.Remove += this.Controller_Remove;
            this.bracketItems.Add(controller);
        }

        private void ControllerOnQuantityChanged()
        {
            this.Validate();
        }

        private void Controller_Remove(BracketItemTemplateViewController controller)
        {
            // Drops the row and unhooks both handlers before disposing it, so the disposed row no
            // longer reaches this group.
            this.bracketItems.Remove(controller);
            controller.QuantityChanged -= this.ControllerOnQuantityChanged;
            controller.Remove -= this.Controller_Remove;
            controller.Dispose();

            // When the leftover row goes, the row now at index 0, the oldest remaining one, takes
            // over the role; if no row remains, the group stays empty.
            if (controller.IsLeftOver)
            {
                var lastBracketItem = this.bracketItems.FirstOrDefault();

                if (lastBracketItem != null)
                {
                    lastBracketItem.IsLeftOver = true;
                }
            }

            this.Validate();
        }

        private void Validate()
        {
            // isNoOrders is true when at least one row exists; then the headers lose the "none"
            // class and the empty-state text is cleared.
            var isNoOrders = this.bracketItems.Any();

            this.BindedObject.UpdateHtml($"{this.ElementId}:headers",
                isNoOrders ? HtmlAction.RemoveCssClass : HtmlAction.AddCssClass, "none");
            this.SetText(isNoOrders ? null : "No " + this.bracketsType.GetDescription() + " orders set up. Press the “Plus” button to create one");

            // Only percent mode with rows is checked; lots mode and an empty group always count as
            // valid. Rows at 60 and 40 sum to 100, above the 99.99 limit, so the group becomes
            // invalid and shows the warning.
            if (isNoOrders && this.QuantityMeasurement == QuantityMeasurement.Percentage)
            {
                this.IsValid = this.IsQuantityValid();
                this.SetWarning(this.IsValid ? null : "Incorrect quantity. Should be less than 100%");
            }
            else
            {
                this.IsValid = true;
            }
            // The name label shows the row count in brackets, for example the group name followed
            // by (3).
            this.nameLabel.Text = $"{this.name} ({this.bracketItems.Count})";
        }

        /// <summary>
        /// Shows a plain message and hides the label when the text is null or empty; unlike
        /// SetWarning it does not touch the warning class.
        /// </summary>
        private void SetText(string text)
        {
            this.warningLabel.Text = text;
            this.warningLabel.Visible = !string.IsNullOrEmpty(text);
        }

        private void SetWarning(string warning)
        {
            this.warningLabel.Text = warning;

            if (string.IsNullOrEmpty(warning))
            {
                this.warningLabel.RemoveClass(CLASS_WARNING, this.warningLabel.ElementId);
                this.warningLabel.Visible = false;
            }
            else
            {
                this.warningLabel.AddClass(CLASS_WARNING, this.warningLabel.ElementId);
                this.warningLabel.Visible = true;
            }
        }

        private bool IsQuantityValid()
        {
            // Sums the field values of the non-leftover rows through their Result; the leftover
            // row is left out because Result gives it the remainder.
            var sumQuantity = (decimal)this.bracketItems
                .Where(b => !b.IsLeftOver)
                .Sum(b => b.Result.Qty);
            // The lots limit is the total minus the symbol's MinLot, so a total of 10 with MinLot
            // 1 gives 9; the percent limit of 99.99 leaves at least 0.01 percent for the leftover.
            var quantityAmount = this.QuantityMeasurement == QuantityMeasurement.Quantity
                ? (decimal)this.quantity - (decimal)this.symbol.MinLot
                : 99.99M;

            return sumQuantity <= quantityAmount;
        }
    }
}
