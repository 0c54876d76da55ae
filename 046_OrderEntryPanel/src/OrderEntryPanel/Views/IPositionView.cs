/*
 * An order entry view with a flag for showing quantity in lots.
 */
namespace OrderEntryPanel.Views;

public interface IPositionView : IOrderEntryView
{
    bool DisplayQuantityInLots { get; set; }
}
