namespace TradingPlatform.PresentationLayer.Plugins.CustomActions {
/// <summary>
/// Implements a CustomAction to cancel buy working orders on the trigger.
/// </summary>
internal class CancelBuyOrdersCustomAction : CancelOrdersCustomAction
{
    /// <summary>
    /// Initializes a new instance of the <see cref="CancelBuyOrdersCustomAction"/> class.
    /// </summary>
    public CancelBuyOrdersCustomAction(ICustomActionContext context)
        : base(context)
    { }

    /// <summary>
    /// Constructor for cloning.
    /// </summary>
    private CancelBuyOrdersCustomAction(CancelBuyOrdersCustomAction action)
        : base(action)
    { }

    /// <inheritdoc/>
    public override CustomActionType Type => CustomActionType.CancelBuyOrders;

    #region Actual action code
    /// <inheritdoc/>
    protected override void Execute(Symbol symbol)
        => Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, Side.Buy, this.SendingSource));

    /// <inheritdoc/>
    protected override void Execute()
        => Task.Run(() => this.CancelOrders());
    #endregion Actual action code

    #region Helpers

    /// <inheritdoc/>
    public override object Clone() => new CancelBuyOrdersCustomAction(this);
    #endregion Helpers

    #region Settings

    /// <summary>
    /// Returns instance of IList<SettingItem> with default settings for the <see cref="CancelBuyOrdersCustomAction"/>
    /// </summary>
    public static IList<SettingItem> DefaultSettings
    {
        get
        {
            var settings = CancelOrdersCustomAction.DefaultSettings;
            // 12 is the type value for cancel-buy actions, added on top of the shared cancel
            // defaults.
            settings.Add(new SettingItemInteger(g.qf.냣낢(), 12));

            return settings;
        }
    }
    #endregion Settings

    /// <summary>
    /// This limits cancellation to buy-side orders on every symbol. Execute runs it through
    /// Task.Run and ignores the returned result.
    /// </summary>
    private AdvancedTradingOperationResult CancelOrders()
        => Core.Instance.AdvancedTradingOperations.CancelOrders(Side.Buy, this.SendingSource);

}
}
