/*
 * Builds the rollover dialog's controls over fixed element ids in the browser and binds them to
 * the view model's bindable names. The drop-down lists every RolloverPriceAdjustment value under
 * its translated description. The offset field is visible only while Offset is selected. A
 * non-empty error shows the error label and disables the rollover button. A non-empty progress
 * string also disables the button and replaces its caption. Each control is created, initialized
 * and populated inside the constructor.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens.FuturesRolloverScreen
{
    internal class ChartFuturesRolloverView : BindableView, ILocalizable
    {
        #region Fields
        private readonly DropDownViewController chartDrawingsAdjustmentDropDown;
        private readonly NumericViewController drawingsPriceAdjustmentOffsetNumeric;

        private readonly LabelViewController errorLabel;

        private readonly ButtonViewController cancelButton;
        private readonly ButtonViewController rolloverButton;
        #endregion

        public ChartFuturesRolloverView(IHtmlBindable browser) : base()
        {
            // The item texts are translated once, at construction. Localize does not rebuild them.
            chartDrawingsAdjustmentDropDown = new DropDownViewController(browser, "drawingsAdjustment")
            {
                Items = Enum.GetValues(typeof(RolloverPriceAdjustment)).Cast<RolloverPriceAdjustment>()
                    .Select(a => new ComboItem(loc._(a.GetDescription()), a)).ToList()
            };

            chartDrawingsAdjustmentDropDown.Initialize();
            chartDrawingsAdjustmentDropDown.Populate();

            drawingsPriceAdjustmentOffsetNumeric = new NumericViewController(browser, "drawingPriceOffset")
            {
                Minimum = int.MinValue,
                Maximum = int.MaxValue,
                Increment = 1,
                DecimalPlaces = 0,
                VisibilityElementId = "drawingPriceOffset"
            };

            drawingsPriceAdjustmentOffsetNumeric.Initialize();
            drawingsPriceAdjustmentOffsetNumeric.Populate();

            errorLabel = new LabelViewController(browser, "error") { VisibilityElementId = "error" };
            errorLabel.Initialize();
            errorLabel.Populate();

            cancelButton = new ButtonViewController(browser, "cancel");
            cancelButton.Initialize();
            cancelButton.Populate();

            rolloverButton = new ButtonViewController(browser, "rollover");
            rolloverButton.Initialize();
            rolloverButton.Populate();
        }

        protected override void BindContext()
        {
            base.BindContext();

            Bind(chartDrawingsAdjustmentDropDown, "selectedItem", "drawingsPriceAdjustment").WithConvertor(new EnumToComboItemConverter()).ApplyValue();
            // The numeric field is visible only for Offset. For example, choosing CurrentPrice
            // hides it, but the offset value the view model holds is left as it was.
            Bind(drawingsPriceAdjustmentOffsetNumeric, "visible", "drawingsPriceAdjustment").WithConvertor(new ValueConverter<RolloverPriceAdjustment>(s => s == RolloverPriceAdjustment.Offset)).ApplyValue();
            Bind(drawingsPriceAdjustmentOffsetNumeric, "value", "drawingsPriceAdjustmentOffset").WithConvertor(new IntDecimalConverter()).ApplyValue();

            Bind(errorLabel, "visible", "error").WithConvertor(new ValueConverter<string>(e => !string.IsNullOrEmpty(e))).ApplyValue();
            Bind(errorLabel, "text", "error").ApplyValue();

            Bind(cancelButton, "command", "cancelCommand").ApplyValue();

            // No source name is given here. The view model exposes RolloverCommand under the
            // bindable name "command".
            Bind(rolloverButton, "command").ApplyValue();
            // Two bindings target the same enabled property, one driven by error and one by
            // progress.
            Bind(rolloverButton, "enabled", "error").WithConvertor(new ValueConverter<string>(e => string.IsNullOrEmpty(e))).ApplyValue();
            Bind(rolloverButton, "enabled", "progress").WithConvertor(new ValueConverter<string>(p => string.IsNullOrEmpty(p))).ApplyValue();
            // An empty progress restores the translated "Rollover" caption; otherwise the progress
            // text itself, such as "Processing...", is shown.
            Bind(rolloverButton, "text", "progress").WithPredicate(e => e != rolloverButton).WithConvertor(new ValueConverter<string>(p => string.IsNullOrEmpty(p) ? loc._("Rollover") : p)).ApplyValue();
        }

        #region Methods
        public override void Dispose()
        {
            base.Dispose();

            errorLabel.Dispose();

            cancelButton.Dispose();
            rolloverButton.Dispose();
        }

        /// <summary>
        /// The caption set here can be overwritten by the progress binding whenever progress
        /// changes.
        /// </summary>
        public void Localize()
        {
            chartDrawingsAdjustmentDropDown.Label = loc._("Chart drawings adjustment");
            cancelButton.Text = loc._("Cancel");
            rolloverButton.Text = loc._("Rollover");
        }
        #endregion
    }
}
