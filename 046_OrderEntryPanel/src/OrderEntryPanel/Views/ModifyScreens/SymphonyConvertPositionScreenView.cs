/*
 * Reuses the close-position screen for converting a position to another product. It overrides the
 * button text to "Convert to {Product}" and the quantity label to "Quantity", and binds Product
 * from the context.
 */
using TradingPlatform.BusinessLayer.DataBinding;

namespace OrderEntryPanel.Views.ModifyScreens;

public class SymphonyConvertPositionScreenView : ClosePositionScreenView
{
    [Bindable("Product")]
    private string Product
    {
        get;
        set
        {
            SetValue(ref field, value);
        }
    } = null!;

    private protected override string ButtonText => $"Convert to {Product}";

    private protected override string QuantityText => "Quantity";

    protected override void BindContext()
    {
        base.BindContext();

        Bind(this, "Product");
    }
}
