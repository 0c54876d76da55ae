namespace TradingPlatform.BusinessLayer.DataBinding;

public partial class Binding
{
    private Action applyCallback;
    private Action clearItemsCallback;

    /// <summary>Runs after each value the binding sets on its target (e.g. to mark a toolbar for repainting).</summary>
    public Binding WithApplyCallback(Action applyCallback)
    {
        this.applyCallback = applyCallback;
        return this;
    }

    /// <summary>Runs when the bound collection is reset (cleared), in place of the remove callback for each item.</summary>
    public Binding WithClearItemsCallback(Action clearItemsCallback)
    {
        this.clearItemsCallback = clearItemsCallback;
        return this;
    }
}
