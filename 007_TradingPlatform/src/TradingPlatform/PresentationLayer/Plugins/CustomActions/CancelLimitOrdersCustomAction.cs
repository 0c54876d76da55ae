namespace TradingPlatform.PresentationLayer.Plugins.CustomActions {
/// <summary>
/// Implements a CustomAction to cancel limit working orders on the trigger.
/// </summary>
internal class CancelLimitOrdersCustomAction : CancelOrdersCustomAction
{
    /// <summary>
    /// Initializes a new instance of the <see cref="CancelLimitOrdersCustomAction"/> class.
    /// </summary>
    public CancelLimitOrdersCustomAction(ICustomActionContext context)
        : base(context)
    { }

    /// <summary>
    /// Constructor for cloning.
    /// </summary>
    private CancelLimitOrdersCustomAction(CancelLimitOrdersCustomAction action)
        : base(action)
    { }

    /// <inheritdoc/>
    public override CustomActionType Type => CustomActionType.CancelLimitOrders;

    #region Actual action code
    /// <inheritdoc/>
    protected override void Execute(Symbol symbol)
        => Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, OrderTypeBehavior.Limit, this.SendingSource));

    /// <inheritdoc/>
    protected override void Execute()
        => Task.Run(() => this.CancelOrders());
    #endregion Actual action code

    #region Helpers

    /// <inheritdoc/>
    public override object Clone() => new CancelLimitOrdersCustomAction(this);
    #endregion Helpers

    #region Settings

    /// <summary>
    /// Returns instance of IList<SettingItem> with default settings for the <see cref="CancelLimitOrdersCustomAction"/>
    /// </summary>
    public static IList<SettingItem> DefaultSettings
    {
        get
        {
            var settings = CancelOrdersCustomAction.DefaultSettings;
            // 14 is the type value for cancel-limit actions, added on top of the shared cancel
            // defaults.
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 14));
            return settings;
        }
    }
    #endregion Settings


    /// <summary>
    /// This cancels only orders with limit behaviour, across all symbols. The call runs on a pool
    /// thread and its result is not inspected.
    /// </summary>
    private AdvancedTradingOperationResult CancelOrders()
        => Core.Instance.AdvancedTradingOperations.CancelOrders(OrderTypeBehavior.Limit, this.SendingSource);
}
}
