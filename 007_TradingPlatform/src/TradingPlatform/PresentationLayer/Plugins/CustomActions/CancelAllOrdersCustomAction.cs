namespace TradingPlatform.PresentationLayer.Plugins.CustomActions {
/// <summary>
/// Implements a CustomAction to cancel all working orders on the trigger.
/// </summary>
internal class CancelAllOrdersCustomAction : CancelOrdersCustomAction
{
    /// <summary>
    /// Initializes a new instance of the <see cref="CancelAllOrdersCustomAction"/> class.
    /// </summary>
    public CancelAllOrdersCustomAction(ICustomActionContext context)
        : base(context)
    { }

    /// <summary>
    /// Constructor for cloning.
    /// </summary>
    private CancelAllOrdersCustomAction(CancelAllOrdersCustomAction action)
        : base(action)
    { }

    /// <inheritdoc/>
    public override CustomActionType Type => CustomActionType.CancelAllOrders;

    #region Actual action code
    /// <inheritdoc/>
    protected override void Execute(Symbol symbol)
        => Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, this.SendingSource));

    /// <inheritdoc/>
    protected override void Execute()
        => Task.Run(() => this.CancelOrders());
    #endregion Actual action code

    #region Helpers

    /// <inheritdoc/>
    public override object Clone() => new CancelAllOrdersCustomAction(this);
    #endregion Helpers

    #region Settings

    /// <summary>
    /// Returns instance of IList<SettingItem> with default settings for the <see cref="CancelAllOrdersCustomAction"/>
    /// </summary>
    public static IList<SettingItem> DefaultSettings
    {
        get
        {
            var settings = CancelOrdersCustomAction.DefaultSettings;
            // 11 is the type value for cancel-all actions, added on top of the shared cancel
            // defaults.
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 11));
            return settings;
        }
    }
    #endregion Settings


    /// <summary>
    /// This cancels across all symbols when there is no symbol context. The result is discarded by
    /// the fire-and-forget caller.
    /// </summary>
    private AdvancedTradingOperationResult CancelOrders()
        => Core.Instance.AdvancedTradingOperations.CancelOrders(this.SendingSource);
}

}
