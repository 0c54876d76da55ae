using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace Controls;

/// <summary>
/// Base of the trading custom actions: finds the symbol an action acts on from its target (the alert's or panel's
/// current symbol) and runs the action on it; its SendingSource tells the orders it sends apart.
/// </summary>
internal abstract class CustomActionBase : CustomAction
{
    protected CustomActionBase(ICustomActionContext context)
        : base(context)
    { }

    protected CustomActionBase(CustomActionBase original)
        : base(original)
    { }

    /// <summary>The name orders sent by this action carry.</summary>
    protected string SendingSource => this.GetType().Name;

    public override void Execute(object obj)
    {
        if (!this.Enabled)
            return;
        this.InvokeAction(this.GetActionSymbol(obj));
    }

    /// <summary>The symbol of the target (an object with a current symbol, or a symbol itself).</summary>
    protected virtual Symbol GetActionSymbol(object target) => target switch
    {
        Symbol symbol => symbol,
        ICurrentSymbol holder => holder.CurrentSymbol,
        _ => null,
    };

    protected abstract void InvokeAction(Symbol onInstrument);

    internal static new IList<SettingItem> DefaultSettings => CustomAction.DefaultSettings;
}
