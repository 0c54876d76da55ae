/*
 * Adds a numeric quantity field to the position screen for choosing how much of a position to
 * close. Initialize builds it on the "quantity" element after the base screen is set up.
 * BindContext ties its visibility, limits, step, precision, value and error to the context, and
 * Localize labels it with QuantityText, which a subclass may override.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.Views.ModifyScreens
{
    public class ClosePositionScreenView : PositionScreenView
    {
        private TradingNumericViewController quantityNumeric;

        private protected override string ButtonText => "Close position";

        private protected virtual string QuantityText => "Quantity to close";

        public override void Initialize(INativeWindow window)
        {
            base.Initialize(window);
            quantityNumeric = new TradingNumericViewController(window.Browser, "quantity");
            quantityNumeric.Initialize();
            quantityNumeric.Populate();
        }

        protected override void BindContext()
        {
           base.BindContext();

            Bind(quantityNumeric, "visible", "allowClosePositionQuantity").ApplyValue();
            Bind(quantityNumeric, "minimum").ApplyValue();
            Bind(quantityNumeric, "maximum").ApplyValue();
            Bind(quantityNumeric, "increment").ApplyValue();
            Bind(quantityNumeric, "decimalPlaces").ApplyValue();
            Bind(quantityNumeric, "value", "quantity").ApplyValue();
            // Bound without ApplyValue, so no error is pushed at bind time; only later updates
            // reach the field.
            Bind(quantityNumeric, "error");
        }

        public override void Localize()
        {
            base.Localize();
            quantityNumeric.Label = QuantityText.loc();
        }
    }
}
